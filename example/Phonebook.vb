' The example's phone book page: a compiled handler, as Mono has no VB compiler for pages at run time.
' Without a query it lists the department tree; with one, the users that the query selects.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports UD = UnifiedDirectory.UnifiedDirectory

Public Class Phonebook
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal Context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim ConnectionString As String = Configuration.WebConfigurationManager.AppSettings("ConnectionString")
        Dim Query As String = Context.Request.Url.Query
        Dim Log As New UD.Log
        Log.Logmessage(Context.Request.RawUrl)
        If Context.Session("BackColor") Is Nothing Then UD.Colors.BuildColors()
        Dim Text As New UD.Language(ConnectionString)
        Dim Db As New UD.SQL(ConnectionString)
        Db.Connect()
        Dim Heading As String = Text.FindText("[Phonebook]", "Heading", "Phone book")
        Dim Page As New StringBuilder
        Page.AppendFormat("<html><head><title>{0}</title></head><body style=""background:{1};color:{2}"">",
                          Heading, Context.Session("BackColor"), Context.Session("FontColor"))
        Page.AppendFormat("<h1 style=""background:{0};color:{1};border:2px solid {2}""><a href=""/"" style=""color:{1}"">{3}</a></h1>",
                          Context.Session("BackHeadColor"), Context.Session("FontHeadColor"), Context.Session("BorderHeadColor"), Heading)
        If Query = "" Then
            Dim Tree As UD.SQL.DirectoryTree = Db.GetDepartmentTreeData(Db.DepartmentTreeFields)
            If Tree IsNot Nothing Then
                Page.Append("<h2>" & HttpUtility.HtmlEncode(Tree.Value) & "</h2>")
                AppendNodes(Page, Tree)
            End If
        Else
            Page.AppendFormat("<table style=""border:1px solid {0}""><tr>", Context.Session("BorderColor"))
            Dim Columns As String() = {"Name", "Phone", "Department", "Title"}
            For Each Name As String In Columns
                Page.Append("<th>" & HttpUtility.HtmlEncode(Text.FindText("[Phonebook]", Name, Name)) & "</th>")
            Next
            Page.Append("</tr>")
            Dim Click2Call As Boolean = Db.useClick2Call
            Using CM As New SqlCommand("SELECT Name, Phone, Department, Title FROM EM_T_USERS WHERE " & UD.ConvertURLQuerytoSQL(Query), Db.getConnection)
                Using DR As SqlDataReader = CM.ExecuteReader()
                    Do While DR.Read()
                        Page.Append("<tr>")
                        For Each Name As String In Columns
                            Dim Cell As String = HttpUtility.HtmlEncode(UD.FormatSQLValue(DR(Name)))
                            If Name = "Phone" And Click2Call And Not IsDBNull(DR(Name)) Then Cell = "<a href=""" & UD.Click2CallString.Replace("$$DESTINATION$$", Cell) & """>" & Cell & "</a>"
                            Page.Append("<td>" & Cell & "</td>")
                        Next
                        Page.Append("</tr>")
                    Loop
                End Using
            End Using
            Page.Append("</table>")
        End If
        Db.Disconnect()
        Page.Append("</body></html>")
        Context.Response.ContentType = "text/html"
        Context.Response.Write(Page.ToString)
    End Sub

    Private Shared Sub AppendNodes(ByVal Page As StringBuilder, ByVal Tree As UD.SQL.DirectoryTree)
        If Tree.Nodes Is Nothing Then Exit Sub
        Page.Append("<ul>")
        For Each Node As UD.SQL.DirectoryTree In Tree.Nodes
            Page.Append("<li><a href=""" & HttpUtility.HtmlAttributeEncode(Node.Parameters()) & """>" & HttpUtility.HtmlEncode(Node.Value) & "</a>")
            AppendNodes(Page, Node)
            Page.Append("</li>")
        Next
        Page.Append("</ul>")
    End Sub
End Class
