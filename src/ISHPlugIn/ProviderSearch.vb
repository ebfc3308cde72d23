' Runs searches against an ISearchProvider after preparing its parameters, and supplies small
' command wrappers for UI bindings. Search works on copies of the parameters. It expands
' placeholder tokens according to each parameter's Datax category, then, unless an exact search is
' asked for, wraps non-boolean text values in asterisks before handing the list to the provider.
' SearchAsync runs that same path on a separate task. ViewParametersToProviderParams writes view
' values back onto their parameters so the resulting list can be passed to Search. The three
' command classes each forward Execute to a delegate given at construction.
Imports ISH.Search
Imports ISH.Interfaces
Imports ISH.PlugInLib

Namespace ISHPlugIn
Public Class ProviderSearch
    ''' <summary>
    ''' Placeholder tokens that ReplaceParamValue looks for. Matching lowercases both the token and
    ''' the value, so a token is found in any letter case.
    ''' </summary>
    Public Const ReplacePNR As String = "$PNR$"
    Public Const ReplaceUID As String = "$UID$"
    Public Const ReplaceYear As String = "$JAHR$"
    Public Const ReplacePrefYear As String = "$VORJAHR$"
    Public Const ReplaceNextYear As String = "$NACHJAHR$"
    Public Const ReplaceNow As String = "$NOW$"
    Public Const ReplaceLetzteWocheDatum As String = "$LWOCHE$"
    Public Const ReplaceNaechsteWocheDatum As String = "$NWOCHE$"
    Public Const ReplaceLetztenMonatDatum As String = "$LMONAT$"
    Public Const ReplaceNaechsteMonatDatum As String = "$NMONAT$"


    ''' <param name="exactSearch">
    ''' False (default): means, using "*" for like
    ''' </param>
    Public Shared Function Search(ByVal provider As ISearchProvider, Optional ByVal parameters As List(Of ISearchParameter) = Nothing, Optional exactSearch As Boolean = False) As ISearchResultList

        ' Any failure is rethrown as a plain Exception whose message is the original's ToString,
        ' so callers lose the original exception type but keep its text and stack trace.
        Try
            If provider IsNot Nothing Then

                Dim searchParams As New List(Of ISearchParameter)
                ' With no parameters passed, the provider's own parameters are used. If those are
                ' Nothing as well, the provider is searched with an empty list.
                If parameters Is Nothing Then
                    parameters = provider.Parameters
                End If

                If parameters IsNot Nothing Then
                    Dim list As New List(Of ISearchParameter)

                    ' Placeholders and wildcards are written to the Copy results rather than to
                    ' the objects passed in.
                    For Each p In parameters
                        list.Add(p.Copy)
                    Next

                    For Each p In list

                        ReplaceParamValue(p)

                        If exactSearch = True Then
                            searchParams.Add(p)
                        Else


                            Dim val As String = p.Value
                            If val IsNot Nothing AndAlso val.Length > 0 Then
                                If Not p.DataType Is GetType(Boolean) Then

                                    ' Existing asterisks at either end are stripped first so
                                    ' exactly one ends up on each side, e.g. "**abc*" becomes
                                    ' "*abc*".
                                    val = val.TrimStart("*").TrimEnd("*")

                                    val = "*" & val & "*"
                                    p.Value = val

                                    searchParams.Add(p)

                                Else
                                    searchParams.Add(p)

                                End If

                            Else
                                searchParams.Add(p)
                            End If
                        End If


                    Next
                End If

                ' When provider is Nothing this is skipped and the function returns Nothing.
                Return provider.Search(searchParams)

            End If
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try

        Return Nothing

    End Function

    Private Shared Sub ReplaceParamValue(ByRef param As ISearchParameter)
        If param IsNot Nothing AndAlso param.Value IsNot Nothing AndAlso TypeOf (param.Value) Is String Then
            ' The whole value is lowercased, not just the token, so the stored value comes back in
            ' lower case even where nothing was replaced.
            Dim val As String = param.Value.ToString.ToLower
            Select Case param.Datax
                Case ISearchParameter.Dataxs.Patient
                    If val.Contains(ReplacePNR.ToLower) Then
                        val = val.Replace(ReplacePNR.ToLower, PlugInManager.Instance.SecurityProvider.CurrentUser.PNR)
                    End If

                Case ISearchParameter.Dataxs.Benutzer
                    If val.Contains(ReplaceUID.ToLower) Then
                        val = val.Replace(ReplaceUID.ToLower, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                    End If

                Case ISearchParameter.Dataxs.Erstellungsdatum
                    If val.Contains(ReplaceYear.ToLower) Then
                        ' The year is converted to text implicitly. The $VORJAHR$ and $NACHJAHR$
                        ' tokens do not contain "$jahr$", so this replacement leaves them intact
                        ' for the checks below.
                        val = val.Replace(ReplaceYear.ToLower, Now.Year)
                    End If

                    If val.Contains(ReplaceNextYear.ToLower) Then
                        val = val.Replace(ReplaceNextYear.ToLower, Now.Year + 1)
                    End If

                    If val.Contains(ReplacePrefYear.ToLower) Then
                        val = val.Replace(ReplacePrefYear.ToLower, Now.Year - 1)
                    End If

                Case ISearchParameter.Dataxs.Geburtsdatum
                    ' Each date token turns the parameter into a BETWEEN range anchored at the
                    ' current moment. For "$LWOCHE$" the value becomes the date seven days back,
                    ' which also serves as MinValue, and MaxValue is now. If several tokens are
                    ' present, later blocks overwrite the operand and bounds set by earlier ones.
                    If val.Contains(ReplaceLetzteWocheDatum.ToLower) Then
                        val = val.Replace(ReplaceLetzteWocheDatum.ToLower, Format(Now.AddDays(-7), "yyyy.MM.dd HH:mm:ss"))
                        param.SQLOperand = ISearchParameter.Operand.BETWEEN
                        param.MinValue = val
                        param.MaxValue = Format(Now, "yyyy.MM.dd HH:mm:ss")
                    End If

                    ' The future-facing tokens reverse the bounds: now is the minimum and the
                    ' shifted date (plus seven days here, plus one month below) is the maximum.
                    If val.Contains(ReplaceNaechsteWocheDatum.ToLower) Then
                        val = val.Replace(ReplaceNaechsteWocheDatum.ToLower, Format(Now.AddDays(7), "yyyy.MM.dd HH:mm:ss"))
                        param.SQLOperand = ISearchParameter.Operand.BETWEEN
                        param.MinValue = Format(Now, "yyyy.MM.dd HH:mm:ss")
                        param.MaxValue = val
                    End If

                    If val.Contains(ReplaceLetztenMonatDatum.ToLower) Then
                        val = val.Replace(ReplaceLetztenMonatDatum.ToLower, Format(Now.AddMonths(-1), "yyyy.MM.dd HH:mm:ss"))
                        param.SQLOperand = ISearchParameter.Operand.BETWEEN
                        param.MinValue = val
                        param.MaxValue = Format(Now, "yyyy.MM.dd HH:mm:ss")
                    End If

                    If val.Contains(ReplaceNaechsteMonatDatum.ToLower) Then
                        val = val.Replace(ReplaceNaechsteMonatDatum.ToLower, Format(Now.AddMonths(1), "yyyy.MM.dd HH:mm:ss"))
                        param.SQLOperand = ISearchParameter.Operand.BETWEEN
                        param.MinValue = Format(Now, "yyyy.MM.dd HH:mm:ss")
                        param.MaxValue = val
                    End If


                Case ISearchParameter.Dataxs.Aenderungsdatum
                    If val.Contains(ReplaceNow.ToLower) Then
                        ' Now is converted to text implicitly, so the inserted format follows the
                        ' current culture rather than the fixed pattern used above.
                        val = val.Replace(ReplaceNow.ToLower, Now)
                    End If
            End Select
            ' Written back for every parameter that reached this point, including categories with
            ' no tokens, which is what applies the lowercasing to them.
            param.Value = val
        End If
    End Sub

    ''' <summary>
    ''' Returns the same parameter objects held by the views, not copies, after storing each view's
    ''' ParamValue into them. Nothing entries are skipped, and a Nothing list yields an empty list.
    ''' </summary>
    Public Shared Function ViewParametersToProviderParams(ByVal viewParams As List(Of Parameter.ParameterViewBase)) As List(Of ISearchParameter)
        Dim list As New List(Of ISearchParameter)

        If viewParams IsNot Nothing Then
            For Each pvb As Parameter.ParameterViewBase In viewParams
                If pvb IsNot Nothing Then
                    pvb.Parameter.Value = pvb.ParamValue
                    list.Add(pvb.Parameter)
                End If
            Next
        End If


        Return list
    End Function

    Public Shared Async Function SearchAsync(ByVal provider As ISearchProvider, Optional ByVal parameters As List(Of ISearchParameter) = Nothing, Optional exactSearch As Boolean = False, Optional ct As Threading.CancellationToken = Nothing) As Task(Of ISearchResultList)
        Try
            ' Search runs as a separate task, so the caller is not blocked while the provider
            ' searches. A search cancelled through ct fails instead of returning its result.
            Dim result = Await Task.Factory.StartNew(Function() Search(provider, parameters, exactSearch), ct)
            ' A cancellation detected here raises OperationCanceledException. The Catch below then
            ' wraps it in a plain Exception, so callers cannot catch it by its cancellation type.
            ct.ThrowIfCancellationRequested()
            Return result
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    End Function


End Class


''' <summary>
''' Forwards Execute to the delegate given in the constructor. CanExecute returns True for every
''' argument, so a bound control is never disabled by this command.
''' </summary>
Public Class GenericCommand
    Implements System.Windows.Input.ICommand
    Private m_ExecuteDelegate As Action(Of Object)

    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Sub New(executeDelegate As Action(Of Object))
        m_ExecuteDelegate = executeDelegate
    End Sub

    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
        m_ExecuteDelegate(parameter)
    End Sub
End Class

''' <summary>
''' Same delegate-forwarding behaviour as GenericCommand: Execute calls the constructor's delegate
''' and CanExecute always returns True.
''' </summary>
Public Class SelectExternalLinkElementCommand
    Implements System.Windows.Input.ICommand
    Private m_ExecuteDelegate As Action(Of Object)

    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Sub New(executeDelegate As Action(Of Object))
        m_ExecuteDelegate = executeDelegate
    End Sub

    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
        m_ExecuteDelegate(parameter)
    End Sub
End Class

''' <summary>
''' Same delegate-forwarding behaviour as GenericCommand: Execute calls the constructor's delegate
''' and CanExecute always returns True.
''' </summary>
Public Class SelectRKVElementCommand
    Implements System.Windows.Input.ICommand
    Private m_ExecuteDelegate As Action(Of Object)

    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Sub New(executeDelegate As Action(Of Object))
        m_ExecuteDelegate = executeDelegate
    End Sub

    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
        m_ExecuteDelegate(parameter)
    End Sub
End Class
End Namespace
