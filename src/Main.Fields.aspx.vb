Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlTypes
Imports System.Security.Cryptography
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse

Partial Public Class WebForm1
Inherits System.Web.UI.Page

#Region " Typical Global Variable Declarations"
    ''' <summary>
    ''' A new page object is created for each request, so none of these fields keeps its value
    ''' across a postback. Anything needed on the next request has to be read back, for example from
    ''' the controls, before use.
    ''' </summary>
    Dim sServerName As String
    Dim sUserName As String
    Dim sPassword As String

    Dim bNoFilter As Boolean
    Dim bShowPrimary As Boolean
    Dim sFieldName As String
    Dim nOperator As Integer
    Dim sCriteria As String
    Dim sSelectedField As String
    Dim bSetupVisible As Boolean
    ''' <summary>
    ''' Two connection objects exist side by side: this SqlClient one and the OleDb cn below. They
    ''' share no state or pool, so opening, closing or changing the connection string on one leaves
    ''' the other as it was.
    ''' </summary>
    Dim SqlConnection1 As New SqlClient.SqlConnection
    Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter

    'Most programs only require these four variables
    Public sVersion As String = "1.0"
    ''' <summary>
    ''' Public, so expressions in the page markup can read it as well as code here.
    ''' </summary>
    Public sCustomerName As String
    Public sEdition As String
    Dim sConnectString As String

    'These ones relate to database-specific arrays 
    Dim DBPrimaryKeys As Object = New Hashtable
    ''' <summary>
    ''' These are typed As Object, so every member call on them is late bound. They compile only
    ''' with Option Strict Off, and a misspelled member or a wrong argument type fails at run time
    ''' rather than at build. DBPrimaryKeys above works the same way.
    ''' </summary>
    Dim DBTables As Object = New ArrayList
    Dim Fields As Object = New ArrayList
    Dim sKeyField As String

    'Here's the database connection itself
    Dim cn As New System.Data.OleDb.OleDbConnection

    'Here are variables for field types, sizes and arrays for booleans,
    'lookup lists and memos
    Dim hshFieldType As New Hashtable
    Dim hshFieldSize As New Hashtable

    'here are the SQL variable
    Dim bTableSwitch As Boolean
    ''' <summary>
    ''' Long is 64-bit, so a count above Integer.MaxValue (2,147,483,647) still fits.
    ''' </summary>
    Dim lRecCount As Long

    'this is the datatable
    Public dt As New DataTable

    ''' <summary>
    ''' Shared, so one pair of arrays serves every page instance and every request thread at once.
    ''' Arrays are mutable, so writing to any element changes it for all users until the application
    ''' restarts. Each holds eight bytes, that is 64 bits.
    ''' </summary>
    Private Shared KEY_64() As Byte = {0, 0, 0, 0, 0, 0, 0, 0}
    Private Shared IV_64() As Byte = {0, 0, 0, 0, 0, 0, 0, 0}
#End Region

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Each field is bound by name to the control with the same ID in the page markup. Renaming it
    ''' in only one place leaves the field Nothing at run time. WithEvents lets handlers attach with
    ''' a Handles clause, and Protected lets the class built from the markup assign it.
    ''' </summary>
    Protected WithEvents txtCriteria As System.Web.UI.WebControls.TextBox
    Protected WithEvents drpOperator As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkShowPrimary As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblPrimaryKey As System.Web.UI.WebControls.Label
    Protected WithEvents lblOrder As System.Web.UI.WebControls.Label
    Protected WithEvents drpSortField As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnFilter As System.Web.UI.WebControls.Button
    Protected WithEvents chkNoFilter As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnSelectField As System.Web.UI.WebControls.Button
    Protected WithEvents btnRemoveField As System.Web.UI.WebControls.Button
    Protected WithEvents btnSelectAll As System.Web.UI.WebControls.Button
    Protected WithEvents Button3 As System.Web.UI.WebControls.Button
    Protected WithEvents btnQuery As System.Web.UI.WebControls.Button
    Protected WithEvents lblAvailableFields As System.Web.UI.WebControls.Label
    Protected WithEvents lblCriteria As System.Web.UI.WebControls.Label
    Protected WithEvents lblSelectedFields As System.Web.UI.WebControls.Label
    Protected WithEvents lbltables As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecs As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

End Class
