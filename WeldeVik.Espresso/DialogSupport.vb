Imports System.IO
Imports WeldeVik.Controls

<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("WeldeVik.Tests")>

''' <summary>
''' Helpers the dialogs (and the main window) call by their plain names: field and card type
''' names, and the comctl32 drag-image calls.
''' </summary>
Public Module DialogSupport

    ''' <summary>Manifest name of the small icon of SupportReminder.</summary>
    Friend Const Espresso16x16Icon As String = "Espresso16x16.ico"

    ''' <summary>A field name as stored: the typed name without blanks.</summary>
    Public Function szPackFieldName(ByVal Name As String) As String
        Return String.Concat(Name.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    Public Function GetCardTypeName(ByVal Value As CardType) As String
        Return CardTypeUtilities.GetCardNameFromType(Value)
    End Function

    ''' <summary>The sort key of a card type: its number, three digits wide.</summary>
    Public Function GetCardTypeNumericName(ByVal Value As CardType) As String
        Return CInt(Value).ToString("000")
    End Function

    ''' <summary>The card type whose name GetCardTypeName gives; an unknown name throws.</summary>
    Public Function CardTypeFromName(ByVal Name As String) As CardType
        For Each ct As CardType In [Enum].GetValues(GetType(CardType))
            If GetCardTypeName(ct) = Name Then Return ct
        Next
        Throw New ArgumentException(Name)
    End Function

    Public Declare Function InitCommonControls Lib "comctl32.dll" () As Boolean
    Public Declare Function ImageList_BeginDrag Lib "comctl32.dll" (ByVal himlTrack As IntPtr, ByVal iTrack As Integer, ByVal dxHotspot As Integer, ByVal dyHotspot As Integer) As Boolean
    Public Declare Sub ImageList_EndDrag Lib "comctl32.dll" ()
    Public Declare Function ImageList_DragEnter Lib "comctl32.dll" (ByVal hwndLock As IntPtr, ByVal x As Integer, ByVal y As Integer) As Boolean
    Public Declare Function ImageList_DragMove Lib "comctl32.dll" (ByVal x As Integer, ByVal y As Integer) As Boolean
    Public Declare Function ImageList_DragLeave Lib "comctl32.dll" (ByVal hwndLock As IntPtr) As Boolean

End Module

''' <summary>Message texts of the dialogs, by name (hidden strings: "[Name]").</summary>
Public Module Msgs
    Public ReadOnly Property LoginMsg1 As String = "[LoginMsg1]"
    Public ReadOnly Property LoginCaption1 As String = "[LoginCaption1]"
    Public ReadOnly Property BadUserID As String = "[BadUserID]"
    Public ReadOnly Property PasswordLengthMsg As String = "[PasswordLengthMsg]"
    Public ReadOnly Property NoConfirmMsg As String = "[NoConfirmMsg]"
End Module

Namespace ID
    ''' <summary>Resource texts by name (hidden strings: "[Name]").</summary>
    Public Module Resources
        Public Function GetResString(ByVal Name As String) As String
            Return "[" & Name & "]"
        End Function
    End Module
End Namespace

Namespace My.Resources
    ''' <summary>The program's named resource texts (hidden strings: "[Name]").</summary>
    Friend Module Resources
        Friend ReadOnly Property NEED_PASSCODE As String = "[NEED_PASSCODE]"
        Friend ReadOnly Property AT_LEAST As String = "[AT_LEAST]"
        Friend ReadOnly Property ONE_NUM As String = "[ONE_NUM]"
        Friend ReadOnly Property NO_ONE_NUM As String = "[NO_ONE_NUM]"
        Friend ReadOnly Property SELECT_SERIAL_PATH As String = "[SELECT_SERIAL_PATH]"
        Friend ReadOnly Property BEANS_1 As String = "[BEANS_1]"
        Friend ReadOnly Property BEANS_2 As String = "[BEANS_2]"
        Friend ReadOnly Property UNSELECTED_SERIAL_PATH As String = "[UNSELECTED_SERIAL_PATH]"
        Friend ReadOnly Property sDash As String = "[sDash]"
        Friend ReadOnly Property NO_CONFIG_INFO As String = "[NO_CONFIG_INFO]"
        Friend ReadOnly Property PATH_NOT_FOUND As String = "[PATH_NOT_FOUND]"
        Friend ReadOnly Property INVALID_PATH As String = "[INVALID_PATH]"
        Friend ReadOnly Property FIVE_LONG As String = "[FIVE_LONG]"
        Friend ReadOnly Property PASTE_TEXT_ONLY As String = "[PASTE_TEXT_ONLY]"
        Friend ReadOnly Property PasteFromClipboard As String = "[PasteFromClipboard]"
    End Module
End Namespace

Public Class StringRegExBuilder
    ''' <summary>A rooted path without characters a path may not hold.</summary>
    Public Shared Function PathIsValid(ByVal PathText As String) As Boolean
        If String.IsNullOrEmpty(PathText) OrElse PathText.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then Return False
        Return Path.IsPathRooted(PathText)
    End Function
End Class

Public Class PMTextMan
    ''' <summary>Text as typed or pasted, without surrounding blanks and quotes.</summary>
    Public Shared Function ReporterString(ByVal Text As String) As String
        If Text Is Nothing Then Return ""
        Return Text.Trim().Trim(""""c).Trim()
    End Function
End Class

Public Class ErrorLogger
    ''' <summary>Writes the error report to the trace log.</summary>
    Public Shared Sub Log(ByVal ex As Exception)
        Trace.WriteLine(ex.ToString())
    End Sub

    Public Shared bdj As Action(Of Exception) = AddressOf Log
End Class
