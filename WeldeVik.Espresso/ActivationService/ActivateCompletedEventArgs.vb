' Carries the outcome of an asynchronous Activate web service call to its completion handler, and
' exposes the first returned value as a string only after checking for an error or cancellation.
Option Strict Off
Option Explicit On

Imports WeldeVik.Espresso
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Global.ActivationService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw values returned by the call, of which Result reads only index 0.
        ''' </summary>
        Friend Arguments() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.Arguments = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, so no value is read from an
                ' incomplete result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.Arguments(0),String)
            End Get
        End Property
    End Class
    
End Namespace
