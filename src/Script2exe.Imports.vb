Imports System.Data.OleDb
Imports System.Drawing.Color
Imports System.Data.SqlClient
Imports System.Web.UI.Page
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic


Partial Friend Class Script2exe
End Class
