Imports System.Data
Imports System.Web
Imports POSMySQL.POSControl

''' <summary>
''' A POST saves the posted form into Products and answers what the library returned; a GET sends
''' the Products rows as an Excel download.
''' </summary>
Public Class ProductsHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim db As New CDBUtil
        Dim cnn = db.EstablishConnection()
        Try
            If context.Request.HttpMethod = "POST" Then
                context.Response.Write(db.AddUpdateTable(context.Request, {"", ""}, "Products", "ProductID", cnn))
            Else
                Dim html As New Text.StringBuilder("<table>")
                For Each row As DataRow In db.List("SELECT ProductID, ProductName FROM Products ORDER BY ProductID", cnn).Rows
                    html.Append("<tr><td>" & row("ProductID") & "</td><td>" & HttpUtility.HtmlEncode(row("ProductName")) & "</td></tr>")
                Next
                Dim util As New UtilityFunction
                util.ExportData(html.Append("</table>").ToString(), "Products.xls", "", "", 0)
            End If
        Finally
            db.CloseConnection(cnn)
        End Try
    End Sub
End Class
