Namespace Defaults

    ''' <summary>The named texts of the print run (hidden strings: "[Name]").</summary>
    Friend Module Text
        Friend Const ApplicationName As String = "[ApplicationName]"
        Friend Const CardTemplateNotAvailable As String = "[CardTemplateNotAvailable]"
        Friend Const NoUnreadCardsDisplayedInView As String = "[NoUnreadCardsDisplayedInView]"
        Friend Const PrintingCardsPrefix As String = "[PrintingCardsPrefix]"
        Friend Const PrintingCardsSuffix As String = "[PrintingCardsSuffix]"
        Friend Const SmartMapCreationFailed As String = "[SmartMapCreationFailed]"
    End Module

End Namespace
