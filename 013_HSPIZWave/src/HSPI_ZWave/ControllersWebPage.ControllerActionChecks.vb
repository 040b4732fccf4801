' Decides whether the web page may start a new controller operation, and builds a checkbox that
' shows the MyManageModeCooper flag. When the page may not proceed, ControllerActionCheck reports
' the reason through divToUpdate under the "zwave_errormessage" key. It uses ControllerOK to read
' the state of MyControllerFunc. OKToProceed is only ever set to False here, never to True, so the
' caller must set it to True before the call.
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.clsJQuery

Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Controller Commands"

    Public Function ControllerActionCheck(ByRef OKToProceed As Boolean) As String
        Dim ErrMsg As String = ""

        ' if system is already doing something else...
        If Not MyManageModeInProgress Then
            If ManageMode = ZW_ControllerConst.enumMM.aa_No_Action Then
            Else
                OKToProceed = False
                ErrMsg = "A controller operation is already underway with another user on the system. Please wait until that one is finished before launching a new one."
                divToUpdate.Add("zwave_errormessage", ErrMsg)
            End If
            ' Both this check and the manage-mode check above can fail in one call, and the later
            ' message then replaces ErrMsg as the return value.
            If Not ControllerOK() Then  'if the controller has not come back from running a controller function, keep the page locked down.
                If MyControllerFunc IsNot Nothing Then
                    If MyControllerFunc.ErrorAcknowledged Then
                        OKToProceed = False
                        If MyControllerFunc.Running Then
                            ' Aborts only when both limits hold. For example, with a 30-second
                            ' Op_Timeout, an operation started 45 seconds ago is aborted only if
                            ' its Abort flag is also set.
                            If Now.Subtract(MyControllerFunc.OperationTime).TotalSeconds > MyControllerFunc.Op_Timeout.TotalSeconds AndAlso MyControllerFunc.Abort Then
                                MyControllerFunc.MyThread.Abort()
                                ErrMsg = "The controller process is being aborted. Please wait."
                                divToUpdate.Add("zwave_errormessage", ErrMsg)
                            Else
                                ErrMsg = "The controller indicates it is still running another function at this time. Please wait."
                                divToUpdate.Add("zwave_errormessage", ErrMsg)
                            End If
                        Else
                            ErrMsg = "The controller indicates it is not available to run another function at this time. Please wait."
                            divToUpdate.Add("zwave_errormessage", ErrMsg)
                        End If
                    Else
                        ' Reached when the function is not running or its error is still
                        ' unacknowledged.
                        OKToProceed = False
                        ErrMsg = "The controller indicates it is not available to run another function at this time, perhaps due to a previous error not having been acknowledged yet."
                        divToUpdate.Add("zwave_errormessage", ErrMsg)
                    End If
                End If
            End If
        End If
        Return ErrMsg
    End Function

    'Checks for an OK before nuking the UI/Controller
    Private Function ControllerOK() As Boolean
        ' With no controller function object, there is nothing in progress, so the controller
        ' counts as free.
        If MyControllerFunc Is Nothing Then
            Return True
        End If
        ' An idle function still blocks the page until its error has been acknowledged.
        If MyControllerFunc.Running Then
            Return False
        Else
            Return MyControllerFunc.ErrorAcknowledged
        End If
    End Function

#End Region

    'Requires PageName / must be run on its own page instance 
    Private Function CooperCheckBox(ByVal Unique As String, ByVal AfterText As String, Optional NoDiv As Boolean = False) As String
        Dim stb As New StringBuilder
        ' When NoDiv is True, only the checkbox and its text are emitted, without the enclosing
        ' "CooperCBDiv_" div.
        If Not NoDiv Then
            stb.Append(clsPageBuilder.DivStart("CooperCBDiv_" & Unique, ""))
        End If
        Dim id As String = "Cooper_" & Unique
        Dim onoffval As Boolean = MyManageModeCooper
        Dim cb As New clsJQuery.jqCheckBox(id, "", PageName, False, True)
        cb.checked = onoffval
        stb.Append(cb.Build)
        ' A null AfterText is replaced so that Trim does not fail; whitespace-only text is not
        ' appended.
        If AfterText Is Nothing Then AfterText = ""
        If Not String.IsNullOrEmpty(AfterText.Trim) Then
            stb.Append(AfterText)
        End If
        If Not NoDiv Then
            stb.Append(clsPageBuilder.DivEnd)
        End If
        Return stb.ToString
    End Function

End Class

End Namespace
