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


End Module
