''' <summary>The table, column and filter names EspressoForm.CardHolderPicker looks up by name.</summary>
Friend NotInheritable Class PQ
    Friend Const aqk As String = "[aqk]"
    Friend Const apy As String = "[apy]"
    Friend Const apz As String = "[apz]"
    Friend Const aqc As String = "[aqc]"
End Class
