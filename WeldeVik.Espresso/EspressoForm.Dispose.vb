' Releases the form's managed resources, its component container and its License object, only when
' called with disposing True, then always hands off to the base Form.
Imports WeldeVik.MagicLibrary
Imports WeldeVik.MagicLibrary.Customizations
Imports WeldeVik.Espresso.Controls
Imports CardCtl = WeldeVik.Controls.CardCtl
Imports SmartCard = WeldeVik.Espresso.Printing.SmartCard
Imports WeldeVik.MagicLibrary.IDListView
Imports Crownwood.Magic.Menus
Imports Crownwood.Magic.Controls
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Configuration.ConfigurationSettings
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


#Region " Dispose "

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Me.Components Is Nothing) Then
                Me.Components.Dispose()
            End If

            ' License is cleared after disposal so that a repeated Dispose call skips it rather
            ' than disposing it twice.
            If (Not Me.License Is Nothing) Then
                Me.License.Dispose()
                Me.License = Nothing
            End If
        End If
        ' Runs on both paths, including finalization, so the Form still releases its own
        ' resources.
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " Win32 GDI imports "



#End Region

End Class
