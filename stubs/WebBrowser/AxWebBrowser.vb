' Stand-in for the Internet Explorer WebBrowser ActiveX control (SHDocVw/AxSHDocVw): a plain Control showing a local page's text.
Imports System.Linq
Imports System.Net
Imports System.Text.RegularExpressions

Namespace SHDocVw
    Public Enum tagREADYSTATE
        READYSTATE_UNINITIALIZED = 0
        READYSTATE_LOADING = 1
        READYSTATE_LOADED = 2
        READYSTATE_INTERACTIVE = 3
        READYSTATE_COMPLETE = 4
    End Enum
End Namespace

Namespace AxSHDocVw

    Public Class AxWebBrowser
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Private ReadOnly view As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericSansSerif, 12)}

        Public Property OcxState As AxHost.State
        Public ReadOnly Property ReadyState As SHDocVw.tagREADYSTATE = SHDocVw.tagREADYSTATE.READYSTATE_UNINITIALIZED

        Public Sub New()
            Controls.Add(view)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        ' Shown, the browser's window lies over its sibling windows (the program's full-window picture box stays
        ' visible under it). Mono gives the text box its first height again when its window is made: fill anew.
        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            If Visible Then BringToFront() : PerformLayout()
        End Sub

        ' Loads the page synchronously (a file, or http on this machine only, 5 s timeout) and shows its text; errors show as text.
        Public Sub Navigate(URL As String)
            _ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_LOADING
            Dim text As String
            Try
                text = PageText(Load(URL))
            Catch ex As Exception
                text = "Cannot open " & URL & ": " & ex.Message
            End Try
            view.Text = text
            _ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE
        End Sub

        Private Shared Function Load(url As String) As String
            Dim u As Uri = Nothing
            If Uri.TryCreate(url, UriKind.Absolute, u) AndAlso (u.Scheme = Uri.UriSchemeHttp OrElse u.Scheme = Uri.UriSchemeHttps) Then
                If Not u.IsLoopback Then Throw New WebException("there is no network here")
                Dim req = WebRequest.Create(u)
                req.Timeout = 5000
                Using resp = req.GetResponse(), r As New StreamReader(resp.GetResponseStream())
                    Return r.ReadToEnd()
                End Using
            End If
            If u IsNot Nothing AndAlso u.IsFile Then url = u.LocalPath
            Return File.ReadAllText(url)
        End Function

        Private Shared Function PageText(html As String) As String
            Dim t = Regex.Replace(html, "<!--.*?-->|<(script|style)\b.*?</\1\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            t = Regex.Replace(t, "<br\s*/?>|</(p|div|tr|li|h\d|title|table)\s*>", vbLf, RegexOptions.IgnoreCase)
            t = WebUtility.HtmlDecode(Regex.Replace(t, "<[^>]*>", ""))
            Dim lines = t.Replace(vbCr, "").Split(CChar(vbLf)).Select(Function(l) Regex.Replace(l, "\s+", " ").Trim())
            Return Regex.Replace(String.Join(vbCrLf, lines), "(\r\n){3,}", vbCrLf & vbCrLf).Trim()
        End Function
    End Class

End Namespace
