' Holds a term extension of TermCount units of TermPeriod, two weeks by default, with declared
' bounds of 1 to 9.
Namespace Update
    Public Class ExtendTerm
        <SelmeRoValidation(Mandatory:=True, MinimumValue:=1, MaximumValue:=9)> _
        Public Property TermCount As Integer = 2

        <SelmeRoValidation(Mandatory:=True)> _
        Public Property TermPeriod As Enums.TermPeriods = Enums.TermPeriods.Week
    End Class
End Namespace
