' Bit values for search options, combined with Or; the last is bit 30.
Namespace BRALATO
Public Class SearchOptionsFlags

    Public Const OPT_MatchCase As Long = 1
    Public Const OPT_UseRegex As Long = 2
    Public Const OPT_RestrictToSelection As Long = 4
    Public Const OPT_AutoCloseOnSearchEnd As Long = 2 ^ 30

End Class
End Namespace
