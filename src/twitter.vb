Option Strict Off
Option Explicit On

''' <summary>
''' Twitter: reading the values of tweets from the API's JSON, cleaning their texts, the searches,
''' timelines and samples of the API, and the statistics of their comparisons.
''' </summary>
Partial Module twitter

    '========================================================================
    ' Reading and cleaning tweet texts and their JSON values
    '========================================================================


    '========================================================================
    ' Twitter API searches, timelines and samples
    '========================================================================


    '========================================================================
    ' Statistics
    '========================================================================

    ''' <summary>
    ''' Pearson's chi-square of the 2x2 table (a b / c d), such as term in the group, rest of the
    ''' group / term outside the group, neither: n(ad - bc)² / ((a + b)(c + d)(a + c)(b + d)).
    ''' A table with an empty row or column shows no association and gives 0.
    ''' </summary>
    Public Function f_ChiSq2By2(ByVal iA As Integer, ByVal iB As Integer, ByVal iC As Integer, ByVal iD As Integer) As Double
        Dim fDenominator As Double = CDbl(iA + iB) * (iC + iD) * (iA + iC) * (iB + iD)
        If fDenominator = 0 Then Return 0
        Return CDbl(iA + iB + iC + iD) * (CDbl(iA) * iD - CDbl(iB) * iC) ^ 2 / fDenominator
    End Function

End Module
