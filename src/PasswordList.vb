Namespace Passwordstate

    Public Class PasswordList

        ' Records a request for access to a Password List, or to one password in it, from the signed-in user.
        Public Shared Sub RequestPasswordListAccess(intPasswordListID As Integer, strPasswordList As String, strDescription As String, intPasswordID As Integer, strTitle As String, strReason As String, strPermissions As String, strSendTo As String)

            Dim strQuery As String

            ' The connection string comes from the PasswordstateConnectionString configuration
            ' entry. Using closes the connection even when the insert throws, and nothing here
            ' catches that exception, so a failure reaches the caller.
            Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                connection.Open()

                strQuery = "INSERT INTO [AccessRequests] (PasswordListID, PasswordList, Description, PasswordID, Title, Reason, Permissions, SendTo, RequestedBy) "
                strQuery += "VALUES (@PasswordListID, @PasswordList, @Description, @PasswordID, @Title, @Reason, @Permissions, @SendTo, @RequestedBy)"

                Dim command As SqlCommand = New SqlCommand(strQuery, connection)
                command.Parameters.AddWithValue("@PasswordListID", intPasswordListID)
                command.Parameters.AddWithValue("@PasswordList", strPasswordList)
                ' A Description or Title of Nothing is stored as an empty string, because a
                ' parameter whose value is Nothing counts as not supplied. The whole-list request
                ' in the tests stores no title in this way.
                command.Parameters.AddWithValue("@Description", If(strDescription, ""))
                command.Parameters.AddWithValue("@PasswordID", intPasswordID)
                command.Parameters.AddWithValue("@Title", If(strTitle, ""))
                command.Parameters.AddWithValue("@Reason", strReason)
                command.Parameters.AddWithValue("@Permissions", strPermissions)
                command.Parameters.AddWithValue("@SendTo", strSendTo)
                ' RequestedBy is read from the session, not from the arguments, so this must run
                ' inside a request whose session holds UserID.
                command.Parameters.AddWithValue("@RequestedBy", HttpContext.Current.Session("UserID").ToString())
                command.ExecuteNonQuery()

            End Using

        End Sub

    End Class

End Namespace
