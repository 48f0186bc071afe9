Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class WebForm1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Decides whether Page_Load may continue. Once Session FirstLoad is set, it returns True
    ''' straight away. If Server.dat exists in the application folder, the result is that file's
    ''' registration check. Otherwise a cookie records the first and last visit and allows 30 days
    ''' from the first visit.
    ''' </summary>
    Private Function bSharewareOrRegister() As Boolean
        '   Check for kind of license we have here and return corresponding value
        Dim sRegFilePath As String = Server.MapPath("Server.dat")
        ' FirstLoad is set on the first cookie pass of a session, so the cookie check runs once
        ' per session unless the trial has expired, which clears it again.
        If Not Session.Item("FirstLoad") Is Nothing Then
            Return True
        Else
            Dim bAppHasBeenReg, bResult As Boolean

            If System.IO.File.Exists(sRegFilePath) Then
                '   Verify registration information
                If Not (bVerifyRegistrationInfo(sRegFilePath)) Then
                    bResult = False
                Else
                    bResult = True
                End If
            Else
                ' Set before the trial check, so later requests in this session skip straight to
                ' True unless the expiry branch below clears it.
                Session.Item("FirstLoad") = True
                '   License does not exist. Check if trial period has expired
                Dim dtFirstVisit, dtLastVisit As DateTime
                Dim lTrialElapsed As Long
                If Request.Cookies.Item("SQLSERVER_TO_WEB") Is Nothing Then
                    With Response.Cookies.Item("SQLSERVER_TO_WEB")
                        .Item("Register") = "False"
                        .Item("FirstVisit") = DateTime.Now.ToShortDateString
                        .Item("LastVisit") = DateTime.Now.ToShortDateString
                    End With
                Else
                    '   Visit again, Get the information from the cookie
                    bAppHasBeenReg = CBool(Request.Cookies.Item("SQLSERVER_TO_WEB").Item("Register"))
                    If Not (bAppHasBeenReg) Then
                        '   Get the dates to check for trial period expiration
                        dtFirstVisit = CDate(Request.Cookies.Item("SQLSERVER_TO_WEB").Item("FirstVisit"))
                        dtLastVisit = CDate(Request.Cookies.Item("SQLSERVER_TO_WEB").Item("LastVisit"))
                        'Update the last visit
                        With Response.Cookies.Item("SQLSERVER_TO_WEB")
                            .Item("Register") = bAppHasBeenReg.ToString
                            ' Writes the first-visit date back unchanged, so the trial keeps
                            ' counting from the original visit while LastVisit moves forward.
                            .Item("FirstVisit") = CStr(dtFirstVisit)
                            .Item("LastVisit") = DateTime.Now.ToShortDateString
                        End With

                        ' DateDiff counts day boundaries. A first visit 10 days ago gives 30 - 10
                        ' = 20 days left; after 31 days the result is -1, so access is refused and
                        ' FirstLoad is cleared.
                        lTrialElapsed = 30 - DateDiff(DateInterval.Day, dtFirstVisit, DateTime.Now)
                        If lTrialElapsed < 0 Then
                            bResult = False
                            Session.Item("FirstLoad") = Nothing
                        Else
                            '   Display remaining days of trial period
                            Response.Write("<script>alert('" + lTrialElapsed.ToString + " days remained!')</script>")
                            bResult = True
                            Session.Item("Trial") = True
                        End If

                    End If
                End If
                ' A fixed far-future expiry keeps the visit dates across browser sessions instead
                ' of letting the cookie end with the browser.
                Response.Cookies.Item("SQLSERVER_TO_WEB").Expires = "#12/31/2099#"
            End If
            Return bResult
        End If
    End Function
    ''' <summary>
    ''' Reads the first line of the key file, decrypts it and splits it as
    ''' host|customer:edition~version. sCustomerName and sEdition are set on the page as a side
    ''' effect. It returns True only when the host equals this machine's DNS host name and the
    ''' trailing part equals sVersion.
    ''' </summary>
    Private Function bVerifyRegistrationInfo(ByVal sKeyFile As String) As Boolean
        '   Read the registration file and verify that the user has properly registered
        '   If yes, return True, else return False
        Dim SR As System.IO.StreamReader
        Dim sHost, sKey As String
        Try
            SR = System.IO.File.OpenText(sKeyFile)
            sKey = SR.ReadLine
            sKey = Decrypt(sKey)
            ' Worked split of "H|N:E~V": "|" is at 1, so sHost is "H"; the customer starts at 2
            ' with length 3-1-1=1, "N"; the edition starts at 4 with length 5-3-1=1, "E"; sKey
            ' becomes "V".
            sHost = sKey.Substring(0, CInt(sKey.IndexOf("|")))
            sCustomerName = sKey.Substring(CInt(sKey.IndexOf("|") + 1), CInt(sKey.IndexOf(":") - sKey.IndexOf("|") - 1))
            sEdition = sKey.Substring(CInt(sKey.IndexOf(":") + 1), CInt(sKey.IndexOf("~") - sKey.IndexOf(":") - 1))
            sKey = sKey.Substring(CInt(sKey.IndexOf("~") + 1))
        Catch Err As System.InvalidCastException
            ' Only InvalidCastException is rewrapped; a missing separator makes Substring throw
            ' ArgumentOutOfRangeException, which propagates as is.
            Throw New System.Data.StrongTypingException(Err.ToString, Err)
        Finally
            SR.Close()
        End Try

        Dim sMachineName As String
        sMachineName = System.Net.Dns.GetHostName
        ' Both the host and the version must match; the alert below names the machine that failed
        ' the check.
        If sMachineName = sHost And sKey = sVersion Then
            Return True
        Else
            Response.Write("<script>alert('" & """" & sMachineName & """" & " is not a registered server name! Please contact " & """support@vendor.example""" & " for further assistance.')</script>")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Base64-decodes the text, runs it through a DES decryptor built from the class-level KEY_64
    ''' and IV_64, and reads the plain text back. An empty input skips all of this and returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function Decrypt(ByVal value As String) As String
        If value <> "" Then
            'Create DES crypto object
            Dim provider As New System.Security.Cryptography.DESCryptoServiceProvider

            'Change the string to a byte stream
            Dim buffer As Byte() = System.Convert.FromBase64String(value)

            'Decrypt the string
            Dim stream As New System.IO.MemoryStream(buffer)
            Dim CryptoStream As New System.Security.Cryptography.CryptoStream(stream, provider.CreateDecryptor(KEY_64, IV_64), System.Security.Cryptography.CryptoStreamMode.Read)
            Dim Reader As New System.IO.StreamReader(CryptoStream)

            Return Reader.ReadToEnd
        End If
    End Function

    ''' <summary>
    ''' The license gate runs first; a False result leaves the page unbuilt. A first (non-postback)
    ''' request loads settings from FILE_IO into session and controls, tests the database login and
    ''' sets up table or lookup mode. Every request then saves the filter choices and rebuilds the
    ''' add/edit form for Session("Operation"). That form sits outside the postback check so its
    ''' controls exist again when the browser posts back.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If bSharewareOrRegister() = False Then
            Return
        End If
        ' CInt of an unset session value is 0, so the grid starts on its first page.
        DataGrid1.CurrentPageIndex = CInt(Session.Item("CurrentPageIndex"))

        If Not Page.IsPostBack Then
            Dim fIO As New FILE_IO
            SqlConnection1.ConnectionString = fIO.CONNECTSTRING
            ' An empty stored connection string means nothing is configured yet, so the connection
            ' screen is shown instead.
            If SqlConnection1.ConnectionString = "" Then
                Response.Write("<script>alert('Please specify server name, datbase, user name, and password on the next screen and click the ""Change DB"" button before proceeding!')</script>")
                DefaultConfigScreen()
                Return
            End If
            Session.Item("ConnectString") = SqlConnection1.ConnectionString
            Session.Item("Mode") = fIO.MODE

            sServerName = fIO.SERVERNAME
            txtServerName.Text = sServerName
            sDatabase = fIO.DATABASENAME
            txtDatabase.Text = sDatabase
            sUserName = fIO.USERNAME
            txtUserName.Text = sUserName
            sPassword = fIO.PASSWORD
            Session.Item("ServerName") = sServerName
            Session.Item("Database") = sDatabase
            Session.Item("UserName") = sUserName
            Session.Item("Password") = sPassword

            txtPageSize.Text = fIO.RECSPERPAGE
            DataGrid1.PageSize = CInt(txtPageSize.Text)


            '   Check for the provided server name, database name, user name, password
            Dim ex As System.Exception

            Try
                ' This OLE DB connection is opened only to test the supplied server, database and
                ' credentials; Finally closes it whatever happens.
                cn.ConnectionString = "Provider=SQLOLEDB; workstation id=" + sServerName + ";packet size=4096;user id=" + sUserName + ";password=" + sPassword + ";data source=" + sServerName + ";persist security info=False;initial catalog=" + sDatabase
                cn.Open()
            Catch ex
                Response.Write("<script>alert('Error opening database connection. Make sure that the server name, database name, user name, and password you supplied are valid!')</script>")
                DefaultConfigScreen()
                Return
            Finally
                cn.Close()
            End Try

            ' In TABLE_MODE an empty saved table name means no stored setup, so the first table in
            ' the list is used and the setup panel shown.
            Select Case Session.Item("Mode")
                Case "TABLE_MODE"
                    ShowConfig()
                    Session.Item("CriteriaS") = sCriteriaS
                    GetTables()
                    If sTableName = "" Then
                        sTableName = drpTables.SelectedValue
                        GetFields(sTableName)
                        ToggleSetup()
                    Else
                        GetFields(sTableName)
                        drpTables.SelectedValue = sTableName
                        drpColumns.SelectedValue = sFieldName
                        drpOperator.SelectedIndex = nOperator
                        txtCriteria.Text = sCriteria
                        drpSortField.SelectedValue = sSortField
                        ' A saved field list that cannot be loaded for the table falls back to the
                        ' configuration screen rather than binding the grid.
                        If bLoad_SelectedFields(sTableName) Then
                            drpSelectedFields.SelectedValue = sSelectedField
                            BindDataGrid()
                        Else
                            DefaultConfigScreen()
                        End If
                    End If
                Case "LOOKUP_MODE"
                    '   Populate table names into drop down list
                    GetBaseTables()
                    ' LOOKUP_MODE runs only when a saved query loads and executes; otherwise the
                    ' SQL editing window is shown.
                    If LoadSQL() Then
                        If Session("CurrentPageIndex") <> Nothing Then
                            DataGrid1.CurrentPageIndex = CInt(Session.Item("CurrentPageIndex"))
                        End If
                        ' GoLast follows the checkbox only while no edit is in progress.
                        If Not Session.Item("EditFlag") Then
                            Session.Item("GoLast") = chkGoToLast.Checked
                        End If
                        If Not ExecuteSQL() Then
                            DefaultSQLWindow()
                        Else
                            pnlSQLMode.Visible = True
                            ToggleSetup()
                        End If
                    Else
                        DefaultSQLWindow()
                    End If

            End Select
        End If
        ' Runs on every request, so session always holds the filter choices currently shown in the
        ' controls.
        Session.Item("Table") = drpTables.SelectedValue
        Session.Item("Field") = drpColumns.SelectedValue
        Session.Item("Operator") = drpOperator.SelectedIndex
        Session.Item("Criteria") = txtCriteria.Text
        Session.Item("SortField") = drpSortField.SelectedValue

        ' The add/edit controls are rebuilt on each request for the current Operation; their IDs
        ' must match those the update and insert handlers look for.
        Select Case Session.Item("Operation")
            Case "AddNew"
                DataGrid1.Visible = False
                btnFirstRec.Visible = False
                btnPrevRec.Visible = False
                btnNextRec.Visible = False
                btnLastRec.Visible = False
                btnSetup.Visible = False
                btnAddNew.Visible = True
                Datagrid2.Visible = False
                btnGrid.Visible = False
                btnCancel2.Visible = True
                btnAddNew.Text = "Add Record"
                btnAddNew.Style.Add("LEFT", "0px")
                btnAddNew.Style.Add("TOP", "0px")
                btnCancel2.Style.Add("LEFT", "85px")
                btnCancel2.Style.Add("TOP", "0px")
                lblNumRecs.Style.Add("LEFT", "150px")
                lblNumRecs.Style.Add("TOP", "0px")
                lblMode.Style.Add("LEFT", "270px")
                lblMode.Style.Add("TOP", "0px")

                Dim sTableName As String = CStr(Session.Item("Table"))
                Dim sRecordID As String = CStr(Session.Item("Rec_ID"))
                Dim sConnectString As String = CStr(Session.Item("ConnectString"))
                Dim cnMain As New SqlClient.SqlConnection(sConnectString)
                cnMain.Open()
                ' TOP 1 is read only for column names and to learn whether the table has any row;
                ' none of its values are copied into the form.
                Dim cmdMain As New SqlClient.SqlCommand("SELECT TOP 1 * FROM [" + Replace(sTableName, "]", "]]") + "]", cnMain)
                cmdMain.CommandType = CommandType.Text
                Dim drdrMain As SqlClient.SqlDataReader = cmdMain.ExecuteReader
                Dim bHasRow As Boolean = drdrMain.Read()
                Dim i, iLen As Integer
                Dim hash As New Hashtable
                ' Both hashtables are keyed by column name and come from session; a missing type
                ' entry compares as unequal to the excluded types.
                hshFieldSize = CType(Session.Item("hshFieldSize"), Hashtable)
                hshFieldType = CType(Session.Item("hshFieldType"), Hashtable)
                Dim sPKField As String = CStr(Session.Item("PrimaryKeyName"))

                For i = 0 To drdrMain.FieldCount - 1
                    ' Variant, Guid and Binary columns get no input at all. IDs use the reader
                    ' position i, so numbering has gaps: a Guid at position 2 gives objBox0,
                    ' objBox1, objBox3.
                    If hshFieldType.Item(drdrMain.GetName(i)) <> OleDb.OleDbType.Variant And hshFieldType.Item(drdrMain.GetName(i)) <> OleDb.OleDbType.Guid And hshFieldType.Item(drdrMain.GetName(i)) <> OleDb.OleDbType.Binary Then
                        ' A column with no recorded size counts as 0, which later gives the 100px
                        ' width.
                        If hshFieldSize.Item(drdrMain.GetName(i)) = Nothing Then
                            iLen = 0
                        Else
                            iLen = hshFieldSize.Item(drdrMain.GetName(i))
                        End If

                        Dim lblField As New Label
                        Dim txtBox As TextBox
                        Dim chkBox As CheckBox
                        If hshFieldType.Item(drdrMain.GetName(i)) = OleDb.OleDbType.Boolean Then
                            chkBox = New CheckBox
                        Else
                            txtBox = New TextBox
                        End If
                        lblField.Font.Italic = True
                        lblField.Font.Bold = True
                        lblField.Text = drdrMain.GetName(i)
                        ' bHasRow guards IsDBNull, so an empty table goes to the Else branch and
                        ' still gets the default date and unchecked boxes.
                        Dim bIsDBNull As Boolean = bHasRow AndAlso drdrMain.IsDBNull(i)
                        If bIsDBNull Then
                            If hshFieldType.Item(drdrMain.GetName(i)) <> OleDb.OleDbType.Boolean Then txtBox.Text = ""
                        Else
                            Select Case hshFieldType.Item(drdrMain.GetName(i))
                                Case OleDb.OleDbType.Boolean
                                    chkBox.Checked = False
                                Case OleDb.OleDbType.DBTimeStamp
                                    txtBox.Text = Today
                            End Select
                        End If
                        If hshFieldType.Item(drdrMain.GetName(i)) = OleDb.OleDbType.Boolean Then
                            ' a check box keeps its own size
                        ElseIf iLen > 255 Then
                            txtBox.Height = New Unit(128)
                            txtBox.Width = New Unit(512)
                            txtBox.TextMode = TextBoxMode.MultiLine
                            txtBox.Wrap = True
                        Else
                            If iLen <= 4 Then
                                txtBox.Width = New Unit(100)
                            Else
                                txtBox.Width = New Unit(5 * iLen)
                            End If
                        End If
                        lblField.ID = "objLabel" + i.ToString
                        PlaceHolder1.Controls.Add(lblField)
                        PlaceHolder1.Controls.Add(New LiteralControl(": "))
                        If hshFieldType.Item(drdrMain.GetName(i)) = OleDb.OleDbType.Boolean Then
                            chkBox.ID = "objBox" + i.ToString
                            PlaceHolder1.Controls.Add(chkBox)
                        Else
                            txtBox.ID = "objBox" + i.ToString
                            PlaceHolder1.Controls.Add(txtBox)
                        End If
                        PlaceHolder1.Controls.Add(New LiteralControl("<br>"))
                    End If
                Next i
                cnMain.Close()
            Case "EditLookupRecord"
                lblNumRecs.Visible = False
                lblMode.Visible = False
                DataGrid1.Visible = False
                btnFirstRec.Visible = False
                btnPrevRec.Visible = False
                btnNextRec.Visible = False
                btnLastRec.Visible = False
                btnSetup.Visible = False
                btnAddNew.Visible = False
                Datagrid2.Visible = False
                btnGrid.Visible = False
                ' Edit mode takes the key of the record to show from Session("Rec_ID").
                GetLookupDetails(CStr(Session.Item("Rec_ID")))
                btnUpdate.Visible = True
                btnCancel.Visible = True
                btnCopy.Visible = True

                btnUpdate.Style.Add("LEFT", "0px")
                btnUpdate.Style.Add("TOP", "0px")
                btnCancel.Style.Add("LEFT", "70px")
                btnCancel.Style.Add("TOP", "0px")
                btnCopy.Style.Add("LEFT", "140px")
                btnCopy.Style.Add("TOP", "0px")
            Case "AddNewLookupRecord"
                lblNumRecs.Visible = False
                lblMode.Visible = False
                DataGrid1.Visible = False
                btnFirstRec.Visible = False
                btnPrevRec.Visible = False
                btnNextRec.Visible = False
                btnLastRec.Visible = False
                btnSetup.Visible = False
                btnAddNew.Text = "Add Record"
                btnAddNew.Visible = True
                Datagrid2.Visible = False
                btnGrid.Visible = False
                ' Add mode passes an empty key; only the edit branch of GetLookupDetails uses it.
                GetLookupDetails("")
                btnCancel.Visible = True
                btnAddNew.Style.Add("LEFT", "0px")
                btnAddNew.Style.Add("TOP", "0px")
                btnCancel.Style.Add("LEFT", "85px")
                btnCancel.Style.Add("TOP", "0px")
        End Select

        ' The client-side confirm must return True for the delete postback to go ahead; the item
        ' name is shown in double quotes.
        btnDelete.Attributes.Add("onclick", "return confirm('Delete " & """" & txtLookupList.Text & """" & "?');")
    End Sub

    ''' <summary>
    ''' Places the SQL panel at the top, with the connection panel and the generated SQL label below
    ''' it, and makes all three visible.
    ''' </summary>
    Private Sub DefaultSQLWindow()
        pnlSQLMode.Style.Add("TOP", "50px")
        pnlSQLMode.Style.Add("LEFT", "8px")

        pnlDBConnect.Style.Add("TOP", "630px")
        pnlDBConnect.Style.Add("LEFT", "8px")

        lblSQL.Style.Add("TOP", "800px")
        lblSQL.Style.Add("LEFT", "8px")
        pnlSQLMode.Visible = True
        pnlDBConnect.Visible = True
        lblSQL.Visible = True
    End Sub

    ''' <summary>
    ''' Hides all data and navigation controls and shows the connection panel with starting values.
    ''' It resets Mode to TABLE_MODE, so the next configured run starts in table mode.
    ''' </summary>
    Private Sub DefaultConfigScreen()
        pnlDBConnect.Style.Add("TOP", "3px")
        pnlDBConnect.Style.Add("LEFT", "8px")
        lblNumRecs.Visible = False
        lblMode.Visible = False
        btnSetup.Visible = False
        btnAddNew.Visible = False
        pnlDBConnect.Visible = True
        pnlSetup.Visible = False
        DataGrid1.Visible = False
        btnFirstRec.Visible = False
        btnPrevRec.Visible = False
        btnNextRec.Visible = False
        btnLastRec.Visible = False

        txtPageSize.Text = 5
        chkShowPrimary.Checked = True
        chkNoFilter.Checked = True
        txtServerName.Text = "(local)"
        txtDatabase.Text = "Northwind"
        txtUserName.Text = "sa"
        btnSetup.Text = "Data"
        Session.Item("Mode") = "TABLE_MODE"
    End Sub

    ''' <summary>
    ''' Copies the saved table-mode settings from FILE_IO into page fields and controls; the
    ''' TABLE_MODE branch of Page_Load calls it before it reads sTableName and the filter values.
    ''' </summary>
    Private Sub ShowConfig()
        Dim fIO As New FILE_IO
        SqlConnection1.ConnectionString = fIO.CONNECTSTRING
        bShowPrimary = fIO.SHOWPRIMARY
        bNoFilter = fIO.NOFILTER
        sTableName = fIO.TABLENAME
        sFieldName = fIO.FIELDNAME
        sSelectedField = fIO.SELECTEDFIELD
        nOperator = fIO.OPERATOR
        sCriteria = fIO.CRITERIA
        sCriteriaS = fIO.CRITERIASTRING
        sSortField = fIO.SORTFIELD
        sSQL = fIO.SQL
        txtPageSize.Text = fIO.RECSPERPAGE
        DataGrid1.PageSize = CInt(txtPageSize.Text)

        chkShowPrimary.Checked = bShowPrimary
        chkNoFilter.Checked = bNoFilter
        ToggleFilterColors()
    End Sub

    ''' <summary>
    ''' Builds a SELECT from drpSelectedFields2. An entry whose Value does not start with the base
    ''' table and contains "] ON [" is a JOIN clause; every other entry's Text goes into the select
    ''' list. With joins, Base and j1, j2, the result is "SELECT f1,f2 FROM [Base] INNER JOIN j1
    ''' INNER JOIN j2".
    ''' </summary>
    Public Sub btnExecute_onclick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExecute.Click
        If drpSelectedFields2.Items.Count = 0 Then
            Response.Write("<script>alert('No field selected!')</script>")
            Return
        End If

        '   Builds the appropriate SQL string
        '   A table name without "[]" suggests some type of a function, e.g., COUNT([RecID])
        '   A table name with "[]" suggests that a field is selected instead of a function
        '   Therefore, quotes must be applied, e.g., [CompanyID].[RecID] (avoid ambiguities with JOINS)
        Dim bFunction As Boolean
        Dim hshJOIN As New Hashtable
        lblSQL.Text = "SELECT "
        Dim iCount, iJoinCount As Integer
        For iCount = 0 To drpSelectedFields2.Items.Count - 1
            If Not drpSelectedFields2.Items(iCount).Value.ToString.StartsWith("[" & Session("BaseTable")) Then
                '   Check for JOIN criteria
                If drpSelectedFields2.Items(iCount).Value.IndexOf("] ON [") > 0 Then
                    iJoinCount += 1
                    hshJOIN.Add(iJoinCount, drpSelectedFields2.Items(iCount).Value)
                    bFunction = True
                Else
                    bFunction = False
                End If
            Else
                bFunction = False
            End If
            If Not bFunction Then
                lblSQL.Text += drpSelectedFields2.Items(iCount).Text + ","
            End If
        Next
        '   Remove the trailing comma
        lblSQL.Text = lblSQL.Text.Remove(lblSQL.Text.Length - 1, 1)

        If iJoinCount > 0 Then
            lblSQL.Text += " FROM [" & Session("BaseTable") & "] INNER JOIN "
            For iCount = 1 To iJoinCount
                If iCount = iJoinCount Then
                    lblSQL.Text += hshJOIN.Item(iCount)
                Else
                    lblSQL.Text += hshJOIN.Item(iCount) & " INNER JOIN "
                End If
            Next
        Else
            lblSQL.Text += " FROM [" & Session("BaseTable") & "]"
        End If

        If chkCriteria.Checked Then
            ' Criteria of one character or fewer are ignored and no WHERE is added.
            If txtCriteriaBox.Text.Length > 1 Then
                lblSQL.Text += " WHERE (" + txtCriteriaBox.Text + ")"
            End If
        End If
        If chkSortField.Checked Then
            lblSQL.Text += " ORDER BY " + drpSortField2.SelectedValue
        End If

        cn.ConnectionString = CStr(Session.Item("ConnectString2"))
        cn.Open()
        ' The restrictions are catalog, schema "dbo" and table. Column 3 of the OLE DB
        ' PRIMARY_KEYS rowset is COLUMN_NAME, and only the first row is kept, so a composite key
        ' contributes just one column.
        Dim dtbPK As DataTable = cn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Primary_Keys,
                                New Object() {sDatabase, "dbo", Session.Item("BaseTable")})
        If dtbPK.Rows.Count > 0 Then
            Session.Item("PrimaryKeyName") = dtbPK.Rows(0).Item(3).ToString
        Else
            Session.Item("PrimaryKeyName") = Nothing
        End If

        ' Each step runs only if the one before returned True: save the query, execute it, then
        ' switch back from the setup view.
        If SaveSQL() Then
            If ExecuteSQL() Then
                ToggleSetup()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Grays the criteria controls while "no filter" is checked and shows them in dark blue
    ''' otherwise.
    ''' </summary>
    Private Sub ToggleFilterColors()
        If chkNoFilter.Checked Then
            lblCriteria.ForeColor = System.Drawing.Color.DarkGray
            drpOperator.ForeColor = System.Drawing.Color.DarkGray
            txtCriteria.ForeColor = System.Drawing.Color.DarkGray
        Else
            lblCriteria.ForeColor = System.Drawing.Color.DarkBlue
            drpOperator.ForeColor = System.Drawing.Color.DarkBlue
            txtCriteria.ForeColor = System.Drawing.Color.DarkBlue
        End If
    End Sub

    ''' <summary>
    ''' Builds the criteria string from the selected field and text, doubling single quotes first.
    ''' E.g. O'Brien with operator 1 gives [Name] LIKE 'O''Brien%'. Operator indexes: 0 equals, 1
    ''' starts with, 2 ends with, 3 contains; any other index leaves only the bracketed field name.
    ''' </summary>
    Private Sub Filter()
        Dim sbCriteria As New System.Text.StringBuilder(txtCriteria.Text)
        sCriteriaS = "[" + drpSelectedFields.SelectedValue + "]"
        sbCriteria.Replace("'", "''")
        Select Case drpOperator.SelectedIndex
            Case 0
                sCriteriaS += " = '" + sbCriteria.ToString + "'"
            Case 1
                sCriteriaS += " LIKE '" + sbCriteria.ToString + "%'"
            Case 2
                sCriteriaS += " LIKE '%" + sbCriteria.ToString + "'"
            Case 3
                sCriteriaS += " LIKE '%" + sbCriteria.ToString + "%'"
        End Select
        Session.Item("CriteriaS") = sCriteriaS
    End Sub
End Class
