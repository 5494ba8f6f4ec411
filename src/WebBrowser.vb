Option Strict Off
Option Explicit On

''' <summary>
''' The window that searches whose pages need a browser open them in. The page is fetched with a
''' plain request and shown as text.
''' </summary>
Public Class WebBrowser
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtPage As System.Windows.Forms.TextBox

    Public Sub New()
        txtPage = New System.Windows.Forms.TextBox
        txtPage.Multiline = True
        txtPage.ReadOnly = True
        txtPage.ScrollBars = System.Windows.Forms.ScrollBars.Both
        txtPage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ClientSize = New System.Drawing.Size(640, 480)
        Me.Controls.Add(txtPage)
        Me.Text = "Web browser"
    End Sub

    ''' <summary>
    ''' Opens sURL and returns the page's text once it has arrived, waiting at most iWaitMillisecs.
    ''' An HTTP error is thrown as a WebException whose message holds its status, e.g. "(412)".
    ''' </summary>
    Public Function s_GetPage(ByVal sURL As String, ByVal iWaitMillisecs As Integer) As String
        Dim hrqRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(sURL)
        hrqRequest.Timeout = iWaitMillisecs
        Dim sPage As String
        Using wrsResponse As System.Net.WebResponse = hrqRequest.GetResponse, _
              srReader As New System.IO.StreamReader(wrsResponse.GetResponseStream, System.Text.Encoding.UTF8)
            sPage = srReader.ReadToEnd
        End Using
        txtPage.Text = sPage
        Me.Show()
        System.Windows.Forms.Application.DoEvents()
        Return sPage
    End Function
End Class
