Namespace Passwordstate

    Public Class Common

        ' Without a signed-in user, sends the browser to the sign-in page, which returns it to strPath.
        Public Shared Sub QuerySessionStatus(strPath As String)

            If HttpContext.Current.Session("UserID") = "" Then
                HttpContext.Current.Response.Redirect("~/signin.aspx?ReturnUrl=" & HttpUtility.UrlEncode(strPath), True)
            End If

        End Sub

        Public Shared Function ReturnCSSStyling() As String

            Return "<style type=""text/css"">body { font-family: Arial, sans-serif; font-size: 13px; } td { padding: 4px 8px; vertical-align: top; } a { margin-right: 12px; }</style>"

        End Function

        ' Appends one line (time, type, category, data) to App_Data/DebugInfo.log under the site.
        Public Shared Sub AddDebugInfoData(strCategory As String, strData As String, strType As String)

            Dim strFolder As String = HttpContext.Current.Server.MapPath("~/App_Data")
            Directory.CreateDirectory(strFolder)
            File.AppendAllText(Path.Combine(strFolder, "DebugInfo.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & strType & vbTab & strCategory & vbTab & strData & Environment.NewLine)

        End Sub

    End Class

End Namespace
