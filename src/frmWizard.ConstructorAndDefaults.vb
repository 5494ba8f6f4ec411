' Holds a wizard form's public string settings with their defaults, builds the form's controls
' when constructed, and releases its component container together with the form when it is
' disposed.
Partial Public Class frmWizard
    Inherits System.Windows.Forms.Form

    Public sgMainSiteNameForWen As String = ""
    Public sgExtraTextForEachSearch As String = ""
    Public sgSearchMarketsToUse As String = ""
    ''' <summary>
    ''' Default value is a pipe-separated list of host and word fragments, with no spaces around the
    ''' separators.
    ''' </summary>
    Public sgIrrelevantWENLinkTargets As String = "pandastats.net|ipaddress.com|statcounter.com|extremetracking.com|siteadvisor.com|quantcast.com|domaintools.com|whois|browsehappy.com|mywot.com|tinyurl.com|validator.w3.org|geek-tools.org|whatisonip.com|histats.com|addthis.com|ipaddressnetwork.com|avgthreatlabs.com|error|alexa.com|siteanalytics|siteexplorer|creativecommons.org|addtoany.com|templatix.com|jigsaw.w3.org|bit.ly|feedburner|preventionweb|printfriendly|omniture|eepurl"
    ''' <summary>
    ''' Same pipe-separated format as the list above.
    ''' </summary>
    Public sgBigSitesToExcludeFromWENLinkTargets As String = "google|bing|yahoo|facebook|youtube|twitter|linkedin|digg|del.icio.us|archive.org|technorati.com|flickr.com|doi.org|reddit|stumbleupon|myspace|pinterest|instagram|tumblr|dmoz|blogger|wordpress|disqus|amazon|apple|delicious|vimeo"

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is released only on an explicit Dispose, not when called from a finalizer.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Runs in both cases, so the Form's own resources are released either way.
        MyBase.Dispose(disposing)
    End Sub

End Class
