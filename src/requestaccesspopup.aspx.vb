' Shows the details of an access request held in session values and lets the user choose who
' should receive it. On first load, Page_Load fills the labels from session keys prefixed RA_ plus
' the user's name, then PopulateListAdministrators queries the list's administrators to fill the
' recipient combo box. SubmitButton_Click reads the same session keys and passes them, with the
' reason text and chosen recipient, to Passwordstate.PasswordList.RequestPasswordListAccess before
' redirecting to the confirmation page.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Partial Class passwords_shared_requestaccesspopup
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Runs only on the first request, so postbacks neither add the combo items again nor
        ' overwrite the user's selection.
        If Not Page.IsPostBack Then

            Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = Environment.NewLine & Passwordstate.Common.ReturnCSSStyling()

            PasswordList.Text = HttpUtility.HtmlEncode(Session("PasswordList"))

            ' When RA_PasswordID is "0", the title shows "Not applicable" and the description goes
            ' in Description1. Otherwise the description sits in Description2 beside the record
            ' title.
            If Session("RA_PasswordID") <> "0" Then
                Description1.Text = ""
                If Session("RA_Description") <> "" Then
                    Description2.Text = HttpUtility.HtmlEncode("(" & Session("RA_Description") & ")")
                End If
                Title.Text = HttpUtility.HtmlEncode(Session("RA_Title"))
            Else
                If Session("RA_Description") <> "" Then
                    Description1.Text = HttpUtility.HtmlEncode("(" & Session("RA_Description") & ")")
                End If
                Description2.Text = ""
                Title.Text = "Not applicable"
            End If

            UserName.Text = HttpUtility.HtmlEncode(Session("FirstName") & " " & Session("Surname"))

            ' Only the codes V, M and A set the label. Any other value leaves Permissions with its
            ' markup default.
            Select Case Session("RA_Permissions")

                Case "V"
                    Permissions.Text = "View Access"
                Case "M"
                    Permissions.Text = "Modify Access"
                Case "A"
                    Permissions.Text = "Admin Access"

            End Select

            PopulateListAdministrators()

        End If

    End Sub

    Protected Sub SubmitButton_Click(sender As Object, e As System.EventArgs) Handles SubmitButton.Click

        Dim PasswordListID As String = Session("RA_PasswordListID")
        Dim PasswordList As String = Session("PasswordList")
        Dim Description As String = Session("RA_Description")
        Dim PasswordID As String = Session("RA_PasswordID")
        Dim Title As String = Session("RA_Title")
        Dim Permissions As String = Session("RA_Permissions")

        ' If any of the user ID, list ID, permissions or list name is empty, no request is sent,
        ' but the redirect below still runs. An empty PasswordID sends 0 and an empty title
        ' instead of record values.
        If Session("UserID") = "" Or PasswordListID = "" Or Permissions = "" Or PasswordList = "" Then

        ElseIf PasswordID = "" Then
            Passwordstate.PasswordList.RequestPasswordListAccess(PasswordListID, PasswordList, Description, 0, "", Reason.Text, Permissions, SendRequestToComboBox.SelectedValue)
        Else
            Passwordstate.PasswordList.RequestPasswordListAccess(PasswordListID, PasswordList, Description, PasswordID, Title, Reason.Text, Permissions, SendRequestToComboBox.SelectedValue)
        End If

        Response.Redirect("accessrequestsent.aspx")

    End Sub

    Sub PopulateListAdministrators()

        Dim strPasswordListID As String = Session("RA_PasswordListID")
        Dim strQuery As String, strRedirectURL As String = ""
        strQuery = ""

        Try

            ' The first SELECT finds users who belong to a security group with 'A' permission on
            ' the list. The second finds users granted 'A' directly. UNION removes duplicate rows,
            ' so a user reached both ways is listed once. The list ID is passed as a parameter,
            ' not concatenated.
            Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                connection.Open()

                ' Get list of users with Admin privileges due to there being a Security Group in the ACL
                strQuery = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                strQuery += "FROM [PasswordListsACL] "
                strQuery += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                strQuery += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                strQuery += "WHERE (PasswordListsACL.Permissions = 'A') AND (PasswordListsACL.PasswordListID = @PasswordListID) "

                ' Also get list of users with Admin privileges that have been given explicit permission to the Password List
                strQuery += "UNION "
                strQuery += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                strQuery += "FROM [PasswordListsACL] "
                strQuery += "INNER JOIN UserAccounts ON UserAccounts.UserID = PasswordListsACL.UserID "
                strQuery += "WHERE (PasswordListsACL.Permissions = 'A') AND (PasswordListsACL.PasswordListID = @PasswordListID)"

                Dim command As SqlCommand = New SqlCommand(strQuery, connection)
                command.Parameters.AddWithValue("@PasswordListID", strPasswordListID)

                Dim reader As SqlDataReader = command.ExecuteReader()

                Dim strFullName As String

                If reader.HasRows Then
                    Do While reader.Read()

                        ' Builds display text such as "First Last (12)". The item value is the
                        ' user ID, which SubmitButton_Click sends as the recipient.
                        strFullName = reader("FirstName").ToString() & " " & reader("SurName").ToString() & " (" & reader("UserID").ToString() & ")"
                        SendRequestToComboBox.Items.Add(New RadComboBoxItem(strFullName, reader("UserID")))

                    Loop
                End If

            End Using

            'Add a default item depending on whether we have Admins in the collection above, or to email the SA's
            Dim DefaultItem As New RadComboBoxItem

            ' Count is taken before the default item is inserted, so it reflects only the
            ' administrator rows. For example, zero rows gives "All Security Administrator(s)".
            If SendRequestToComboBox.Items.Count <> 0 Then
                DefaultItem.Text = "All Password List Administrator(s)"
            Else
                DefaultItem.Text = "All Security Administrator(s)"
            End If

            ' The default item has an empty value and starts selected, so submitting without a
            ' choice passes an empty string as the recipient.
            DefaultItem.Value = ""
            DefaultItem.Selected = True

            ' Add this as first item in the list
            SendRequestToComboBox.Items.Insert(0, DefaultItem)

        Catch ex As Exception

            ' These two exception messages redirect to the data-integrity error page, with the
            ' method name in the query string. strRedirectURL is still empty at this point, so the
            ' URL is always built here.
            If ex.Message = "RedirectException" Or ex.Message = "Padding is invalid and cannot be removed." Then

                If strRedirectURL = "" Then
                    strRedirectURL = "/error/dataintegrityerror.aspx?method=" & HttpContext.Current.Server.UrlEncode(System.Reflection.MethodBase.GetCurrentMethod().Name)
                End If

                HttpContext.Current.Response.Redirect(strRedirectURL, True)

            Else

                ' Any other error is recorded in session and logged, and the page keeps whatever
                ' combo items were added before the failure.
                HttpContext.Current.Session("ErrorCode") = ex.Message
                HttpContext.Current.Session("stacktrace") = ex.StackTrace
                Passwordstate.Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")

            End If

        End Try

    End Sub

End Class
