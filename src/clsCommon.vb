''' <summary>
''' Shared state read by clsAnalyzer: the cast-counting switch and the role-name dictionary.
''' </summary>
Public Class clsCommon
    Public Shared DontExcludeCast As Boolean = True
    Public Shared RoleDict As Generic.Dictionary(Of String, Boolean)
End Class
