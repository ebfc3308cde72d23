' View model for a group-selection dialog. Groups come from the data source as a DataView whose
' rows carry Selected and Id columns, and SelectedGroups reads back the Ids of ticked rows.
' ShowAllGroups switches GroupsFilter between no filter and only names beginning with 'KG
' Startseite'. CloseCommand chooses OK or Cancel from its parameter.
Imports System.ComponentModel
Imports System.Data
Imports DataSearch.Core.ISHPlugIn
Imports DOX.Framework.Core


Public Class GroupListViewModel
    Inherits DialogViewModel


#Region " Definitionen "


    Private m_Groups As DataView
    Private m_SelectedGroups As List(Of Integer)
    Private m_ShowAllGroups As Boolean = False
    Private m_ds As ISH.XMLStructure.ISHDataSource
    Private m_GroupsFilter As String
#End Region


#Region " Eigenschaften "


    Public Property [Groups]() As DataView
        Get
            Return Me.m_Groups
        End Get
        Set(ByVal value As DataView)
            Me.m_Groups = value
            OnPropertyChanged("Groups")
        End Set
    End Property

    ''' <summary>
    ''' The list is rebuilt on every read from the underlying table's rows rather than from the
    ''' filtered view, so a ticked group hidden by GroupsFilter still counts.
    ''' </summary>
    Public ReadOnly Property SelectedGroups As List(Of Integer)
        Get
            Me.m_SelectedGroups = New List(Of Integer)
            Try
                For Each row As DataRow In Me.m_Groups.Table.Rows
                    If row("Selected") = True Then
                        Me.m_SelectedGroups.Add(CInt(row("Id")))
                    End If
                Next
            Catch ex As Exception

            End Try
            Return Me.m_SelectedGroups
        End Get
    End Property

    Public Property ShowAllGroups() As Boolean
        Get
            Return Me.m_ShowAllGroups
        End Get
        Set(ByVal value As Boolean)
            ' The filter is reapplied only when the value actually changes, but the change
            ' notification is raised either way.
            Dim b As Boolean = Me.m_ShowAllGroups
            Me.m_ShowAllGroups = value
            If b <> value Then FilterGroups()
            OnPropertyChanged("ShowAllGroups")
        End Set
    End Property


    Public Property GroupsFilter() As String
        Get
            Return Me.m_GroupsFilter

        End Get
        Set(ByVal value As String)
            Me.m_GroupsFilter = value
            OnPropertyChanged("GroupsFilter")
        End Set
    End Property

#End Region

    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New()
        Me.m_ds = ds
        Me.m_CloseCommand = New GenericCommand(AddressOf OnClose)
    End Sub


    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal selectedGroups As List(Of Integer))
        ' Chaining to the first constructor stores m_ds and creates the close command before
        ' LoadGroups uses the data source.
        Me.New(ds)
        LoadGroups(selectedGroups)
    End Sub

    Public Sub LoadGroups(ByVal selectedGroups As List(Of Integer))

        Me.Groups = ISH.BLL.FMStartPage.GetGroupes(Me.m_ds, selectedGroups).DefaultView
        ' Applies the current ShowAllGroups state, which is False on a new instance, so a freshly
        ' loaded list starts restricted to the 'KG Startseite' groups.
        FilterGroups()
    End Sub


    Public Sub FilterGroups()
        If Me.m_ShowAllGroups Then
            Me.GroupsFilter = ""
        Else
            ' The string uses DataView row-filter syntax. This class only stores and announces it
            ' and never assigns it to Groups.
            Me.GroupsFilter = "Name like 'KG Startseite%'"
        End If
    End Sub



#Region " Commands "


    Private m_CloseCommand As ISHPlugIn.GenericCommand
    Public ReadOnly Property CloseCommand() As ISHPlugIn.GenericCommand
        Get
            Return Me.m_CloseCommand
        End Get
    End Property

    Private Sub OnClose(ByVal param As Object)
        ' Nothing means cancel. Any non-null parameter, whatever its value, closes with OK.
        If param Is Nothing Then
            Me.m_DialogResult = False
            RaiseCancelEvent(Me, EventArgs.Empty)
        Else
            Me.m_CloseOnOK = True
            Me.m_DialogResult = True
            RaiseOKEvent(Me, EventArgs.Empty)
        End If
    End Sub

#End Region

End Class
