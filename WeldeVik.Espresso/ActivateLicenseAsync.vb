' Runs one asynchronous license activation against the activation server and reports the outcome
' through flags and an optional completion callback. The caller sets License, Keys and ProfileHash
' and then calls Activate, which resets the flags, creates the server proxy, copies the activation
' limit and starts BeginActivateLicense with ActivateComplete as its callback. ActivateComplete
' imports the returned license into m_License or, on failure, logs and optionally shows a message.
' In every case it then disposes the proxy, sets CompletedFlag and invokes CompleteHandler. Abort
' sets AbortedFlag, so a completion that arrives afterwards is treated as aborted and its result
' is ignored.
Imports WeldeVik.Espresso

Namespace Global.Xheo.Licensing

Public Class ActivateLicenseAsync


    Public Keys As String
    Public ProfileHash As String
    Public ActivationServerURL As String
    ''' <summary>
    ''' This must be set before Activate, which reads its Limits and exports it. After a successful
    ''' activation it is replaced by the imported license.
    ''' </summary>
    Public m_License As Xheo.Licensing.ExtendedLicense

    Friend ActivationServer As Xheo.Licensing.ExternalActivationServer.XheoLicensingActivationServer

    Friend ProgressHandler As ProgressCallbackDelegate
    Friend CompleteHandler As CompleteCallbackDelegate

    ''' <summary>
    ''' These flags are written in ActivateComplete, which may run on another thread than the
    ''' caller's, and are read by the polling properties below.
    ''' </summary>
    Friend CompletedFlag As Boolean
    Friend SuccessFlag As Boolean
    Friend AbortedFlag As Boolean

    Public Delegate Sub ProgressCallbackDelegate(ByVal sender As Object)
    Public Delegate Sub CompleteCallbackDelegate(ByVal sender As Object, ByVal License As Xheo.Licensing.ExtendedLicense)

    Public Sub New()
        CompletedFlag = False
        SuccessFlag = False
        AbortedFlag = False
    End Sub

    Public Sub New(ByVal ProgressCallback As ProgressCallbackDelegate, ByVal CompleteCallback As CompleteCallbackDelegate)
        CompletedFlag = False
        SuccessFlag = False
        AbortedFlag = False
        ProgressHandler = ProgressCallback
        CompleteHandler = CompleteCallback
    End Sub

    ''' <summary>
    ''' A True result only means the request was started. Whether activation worked is known from
    ''' Success once IsComplete turns True.
    ''' </summary>
    Public Function Activate(ByVal Interactive As Boolean) As Boolean

        CompletedFlag = False
        AbortedFlag = False
        SuccessFlag = False

        ActivationServer = New Xheo.Licensing.ExternalActivationServer.XheoLicensingActivationServer


        ' Only the first ActivationLimit found is used. Without one, the server's MaximumCount
        ' keeps its default.
        For Each l As Xheo.Licensing.Limit In m_License.Limits
            If TypeOf l Is Xheo.Licensing.ActivationLimit Then
                ActivationServer.MaximumCount = DirectCast(l, Xheo.Licensing.ActivationLimit).MaximumCount

                Exit For
            End If
        Next

        Try
            If Routines.DetailedErrors Then Trace.WriteLine("Activating license")
            ' Interactive travels as the async state and is read back in ActivateComplete to
            ' decide whether message boxes may be shown.
            ActivationServer.BeginActivateLicense(m_License.ExportForActivation, Keys, ProfileHash, AddressOf ActivateComplete, Interactive)

            Return True
        Catch ex As Exception
            Trace.TraceError("Network error: " & ex.Message)
            Return False
        End Try

    End Function
    Private Sub ActivateComplete(ByVal ar As System.IAsyncResult)

        ' Only a Boolean False state turns prompts off. A state of Nothing, or any non-Boolean
        ' value, yields True.
        Dim interactive As Boolean = If(TypeOf ar.AsyncState Is Boolean AndAlso Not CBool(ar.AsyncState), False, True)

        Try
            ' After Abort, EndActivateLicense is skipped and SuccessFlag stays False, but the
            ' Finally block still marks completion and calls the handler.
            If ar.IsCompleted AndAlso Not AbortedFlag Then

                If Routines.DetailedErrors Then Trace.WriteLine("Activation Complete")

                Dim lic As String = ActivationServer.EndActivateLicense(ar)

                Dim newLic As New Xheo.Licensing.ExtendedLicense
                If Routines.DetailedErrors Then Trace.WriteLine(lic)
                newLic.Import(lic)
                If Not newLic Is Nothing Then
                    ' Replacing m_License here is what lets CompleteHandler and Result see the
                    ' activated license.
                    m_License = newLic
                End If
                SuccessFlag = True
            Else
                Trace.TraceInformation("License activation aborted")
            End If


        Catch ex0 As System.Web.Services.Protocols.SoapException
            Trace.TraceError("License has been revoked")

            ' For a first message line such as "Fault: ERROR_14- Seat limit reached", the user
            ' sees only "Seat limit reached": the text is cut after the marker and trimmed.
            If ex0.Message.ToUpper().IndexOf("ERROR_14-") > 0 Then
                Trace.TraceError(ex0.Message)
                If interactive Then
                    Dim message As String
                    message = ex0.Message.Split(ControlChars.Lf)(0)
                    message = message.Substring(message.ToUpper().IndexOf("ERROR_14-") + "ERROR_14-".Length).Trim()
                    MsgBox(message, MsgBoxStyle.Information, Application.ProductName)
                End If
            ElseIf ex0.Message.ToUpper().IndexOf("DEACTIVATION") > 0 Or ex0.Message.ToUpper().IndexOf("ACTIVATION") > 0 Then
                If interactive Then
                    Dim message As String


                    message = String.Format("The license could not be activated on this computer. Do you want to request a recovery of your license from {0}?", Application.CompanyName)


                    If MsgBox(message, CType(MsgBoxStyle.Question + MsgBoxStyle.OkCancel, MsgBoxStyle), Application.ProductName) = MsgBoxResult.Ok Then
                        Try
                            Dim Service As New ActivationService.EspressoIDLicensingActivationServer
                            Try


                                ' The recovery request sends the current license export together
                                ' with an error report built from the SOAP exception. Any failure
                                ' is only traced.
                                Service.RetrieveLicense(Me.License.ExportForActivation, Routines.BuildErrorReport(ex0, True, False))
                            Finally
                                If Service IsNot Nothing Then Service.Dispose()
                            End Try
                        Catch ex3 As Exception
                            Trace.TraceError("License recovery failed: " & ex3.Message)
                        End Try
                    End If

                End If
            Else
                ' do not attempt recover

                Trace.TraceError(ex0.Message)
                If interactive Then
                    Dim message As String
                    message = ex0.Message
                    MsgBox(message, MsgBoxStyle.Information, Application.ProductName)
                End If
            End If


            ' Every SOAP failure branch ends with activation counted as unsuccessful.
            SuccessFlag = False
        Catch ex1 As ApplicationException
            Trace.TraceError(ex1.Message)

            If interactive Then
                MsgBox(ex1.Message, MsgBoxStyle.Information, Application.ProductName)
            End If

            SuccessFlag = False

        Catch ex2 As System.Net.WebException
            Trace.TraceError("Web exception: " & ex2.Message)
            If interactive Then
                MsgBox("The activation server could not be reached." & Environment.NewLine & ex2.Message, MsgBoxStyle.Information, Application.ProductName)
            End If

            SuccessFlag = False
        Catch ex3 As Exception
            Trace.TraceError(ex3.Message)
            If interactive Then
                MsgBox("The license could not be activated." & Environment.NewLine & ex3.Message, MsgBoxStyle.Information, Application.ProductName)
            End If
            SuccessFlag = False
        Finally

            ' cleanup

            If ActivationServer IsNot Nothing Then
                ActivationServer.Dispose()
                ActivationServer = Nothing
            End If

            ' Setting this in Finally guarantees that pollers see completion on success, failure
            ' and abort alike. The handler runs after the flag is set, and its exceptions are
            ' caught so they do not escape the async callback.
            CompletedFlag = True

            Try
                If CompleteHandler IsNot Nothing Then CompleteHandler(Me, m_License)
            Catch ex4 As Exception
                Trace.TraceError("Activation callback failed: " & ex4.Message)
            End Try
        End Try

    End Sub

    Public ReadOnly Property IsComplete() As Boolean
        Get
            Return CompletedFlag
        End Get
    End Property

    Public ReadOnly Property Success() As Boolean
        Get
            Return SuccessFlag
        End Get
    End Property

    Public Property License() As Xheo.Licensing.ExtendedLicense
        Get
            Return m_License
        End Get
        Set(ByVal Value As Xheo.Licensing.ExtendedLicense)
            m_License = Value
        End Set
    End Property

    Public ReadOnly Property Aborted() As Boolean
        Get
            Return AbortedFlag
        End Get
    End Property

    ''' <summary>
    ''' The flag is set before the server call, so a completion that races in afterwards finds
    ''' AbortedFlag set and discards its result.
    ''' </summary>
    Public Sub Abort()
        Trace.TraceInformation("Aborting activation")

        AbortedFlag = True
        ActivationServer.Abort()
    End Sub


#Region "Other names callers use"
    ''' <summary>
    ''' These members are alternative names that forward to, or read the same state as, the members
    ''' above.
    ''' </summary>
    Public Function ReactivateLicense(ByVal Interactive As Boolean) As Boolean
        Return Activate(Interactive)
    End Function

    Public ReadOnly Property IsCompleted() As Boolean
        Get
            Return CompletedFlag
        End Get
    End Property

    Public ReadOnly Property Done() As Boolean
        Get
            Return CompletedFlag
        End Get
    End Property

    Public ReadOnly Property AnyExceptions() As Boolean
        Get
            ' This is the plain negation of SuccessFlag, so it is True before completion and after
            ' an abort as well as after a failure.
            Return Not SuccessFlag
        End Get
    End Property

    Public ReadOnly Property HasResult() As Boolean
        Get
            Return SuccessFlag AndAlso m_License IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsCanceled() As Boolean
        Get
            Return AbortedFlag
        End Get
    End Property

    Public ReadOnly Property Result() As Xheo.Licensing.ExtendedLicense
        Get
            Return m_License
        End Get
    End Property

    Public Sub Cancel()
        Abort()
    End Sub
#End Region

End Class

End Namespace
