Option Strict Off
Option Explicit On

''' <summary>
''' Reads values from the JSON text that web APIs return, and fetches the pages of those APIs.
''' </summary>
Partial Module JSON

    '========================================================================
    ' Reading values from JSON text
    '========================================================================


    '========================================================================
    ' Fetching the pages of web APIs
    '========================================================================


End Module
