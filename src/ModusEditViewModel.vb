' View model for a dialog that names and saves a mode. The constructors take the data source and,
' for an existing mode, its Guid and name. SaveCommand checks the name, asks the data layer
' whether saving is allowed, then saves and closes with OK. Any rejection shows a message box and
' leaves the dialog open.
Imports System.ComponentModel
Imports DataSearch.Core.ISHPlugIn
Imports DOX.Framework.Core

Public Class ModusEditViewModel
    Inherits DialogViewModel

#Region " Definitionen "

    Dim m_SecPolicy As Global.ISHPlugIn.LROOESecurityPolicy = Global.ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy("StartSeite")
    Private m_ModusName As String
    Private m_ModusId As Guid
#End Region

#Region " Eigenschaften "

    Public Property ModusId() As Guid
        Get
            Return Me.m_ModusId
        End Get
        Set(ByVal value As Guid)
            Me.m_ModusId = value
            OnPropertyChanged("ModusId")
        End Set
    End Property

    Public Property ModusName() As String
        Get
            Return Me.m_ModusName
        End Get
        Set(ByVal value As String)
            Me.m_ModusName = value
            OnPropertyChanged("ModusName")
        End Set
    End Property


#End Region

    Public Sub New()
        MyBase.New()
        Me.m_SaveCommand = New GenericCommand(AddressOf Me.OnSave)
    End Sub

    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource)
        ' Chaining to the parameterless constructor creates SaveCommand before the data source is
        ' stored.
        Me.New()
        Me.m_ds = ds
    End Sub

    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal modusUid As Guid, ByVal modusName As String)
        Me.New(ds)
        ' The fields are set directly, so no change notifications are raised during construction.
        Me.m_ModusId = modusUid
        Me.m_ModusName = modusName
    End Sub

#Region " Commands "


    Private m_SaveCommand As ISHPlugIn.GenericCommand
    Public ReadOnly Property SaveCommand() As ISHPlugIn.GenericCommand
        Get
            Return Me.m_SaveCommand
        End Get
    End Property

    Private Sub OnSave()
    
        Try 
            ' A missing name stops the save here, before any call to the data source.
            If Me.ModusName Is Nothing OrElse Me.ModusName Is String.Empty Then
                MsgBox ("Es wurde kein Name eingegeben." & vbCrLf & "Geben Sie zuerste einen Namen ein.", MsgBoxStyle.Exclamation, "Modus speichern...")            
                Return
            End If

            ' On False the message reports that another mode already has this name, and nothing is
            ' saved.
            If (ISH.BLL.FMDataSearch.AllowModusSave(Me.m_ds, Me.ModusId, Me.ModusName)) Then
                 ISH.BLL.FMDataSearch.SaveModus(Me.m_ds, Me.ModusId, Me.ModusName)
                 MsgBox ("Daten wurden erfolgreich gespeichert.", MsgBoxStyle.Information, "Modus speichern...")
                 ' Both flags are set before RaiseOKEvent, so they already hold the OK result when
                 ' the event fires.
                 Me.m_CloseOnOK = True
                 Me.m_DialogResult = True
                 RaiseOKEvent(Me, EventArgs.Empty)
            Else
                MsgBox ("Es existiert bereits ein Modus mit dem selben Namen!", MsgBoxStyle.Exclamation, "Modus speichern...")
            End If                         
        Catch ex As Exception
            ' Any exception from the check or the save goes to ShowError with a message, and the
            ' dialog stays open.
            ISH.LogHandler.ShowError(GetType(SaveSearchViewModel), "Fehler beim Speichern des Modus.", ex)
        End Try


    End Sub

#End Region

End Class
