Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class WebForm1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Passed as the catalog restriction when QueryTable asks the provider for the selected table's
    ''' primary key rows.
    ''' </summary>
    Dim sDatabase As String
    ''' <summary>
    ''' Page fields do not survive a postback, so QueryTable reloads this from Session("SortField")
    ''' on each request.
    ''' </summary>
    Dim sSortField As String

    Protected WithEvents drpTables As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents txtPageSize As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSetup As System.Web.UI.WebControls.Button
    Protected WithEvents pnlSetup As System.Web.UI.WebControls.Panel
    Protected WithEvents btnLastRec As System.Web.UI.WebControls.Button
    Protected WithEvents btnFirstRec As System.Web.UI.WebControls.Button
    Protected WithEvents btnAddNew As System.Web.UI.WebControls.Button
    Protected WithEvents pnlSQLMode As System.Web.UI.WebControls.Panel
    Protected WithEvents drpLookupList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtLookupList As System.Web.UI.WebControls.TextBox
    Protected WithEvents drpCriteria As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drpOperator2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drpSortField2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblSQL As System.Web.UI.WebControls.Label
    Protected WithEvents drpSelectedFields2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtCriteria2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkSortField As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkCriteria As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblMode As System.Web.UI.WebControls.Label
    Protected WithEvents pnlDBConnect As System.Web.UI.WebControls.Panel
    Protected WithEvents btnNextRec As System.Web.UI.WebControls.Button
    Protected WithEvents btnPrevRec As System.Web.UI.WebControls.Button
    Protected WithEvents txtCriteriaBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkGoToLast As System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Checks the chosen table and field list before binding, and stops at the first failed check
    ''' with a browser alert. It takes the primary key name from the schema, falling back to the
    ''' session value, and requires that name in drpSelectedFields plus at least one other field.
    ''' Only then does it restore session state, bind the grid, save settings and switch back to the
    ''' data view.
    ''' </summary>
    Private Sub QueryTable()

        Dim I As Integer
        Dim sPKName As String
        Dim dtTable As DataTable

        ' An empty selection stops here, before any connection is opened.
        If drpTables.SelectedValue = "" Then
            Response.Write("<script>alert('No table selected!')</script>")
            Exit Sub
        End If

        ' The session value is kept only when the schema query below returns no primary key rows.
        sPKName = Session("PrimaryKeyName")
        cn.ConnectionString = Session("ConnectString2")
        cn.Open()
        ' The OLE DB PRIMARY_KEYS restrictions are catalog, schema and table, with the schema
        ' fixed to "dbo". Column 3 of each row is COLUMN_NAME, and only the first row is used, so
        ' a multi-column key contributes just its first returned column.
        dtTable = cn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Primary_Keys, New Object() {sDatabase, "dbo", drpTables.SelectedValue})
        If dtTable.Rows.Count > 0 Then sPKName = dtTable.Rows(0)(3).ToString

        'Make sure primarykey is in drpSelectedFields Collection
        For I = 0 To drpSelectedFields.Items.Count - 1
            If drpSelectedFields.Items(I).ToString = sPKName Then Exit For
        Next
        If I = drpSelectedFields.Items.Count Then
            Response.Write("<script>alert('Primary key must be included!')</script>")
            Exit Sub
        End If

        'Make sure at least 2 fields are in the Collection (primary key and one more field besides primarykey)
        If drpSelectedFields.Items.Count < 2 Then
            Response.Write("<script>alert('Must select at least 1 field besides primary key field!')</script>")
            Exit Sub
        End If

        ' These values are read back from session because module-level values are not kept between
        ' requests.
        sTableName = Session("Table")
        sSortField = Session("SortField")
        hshFieldType = Session("hshFieldType")

        ' Bind first, then save, then toggle. In TABLE_MODE with the setup panel showing,
        ' ToggleSetup hides it, or redirects when ReloadTable is set.
        BindDataGrid()
        Save_Settings()
        ToggleSetup()

    End Sub
    ''' <summary>
    ''' Filter runs before QueryTable so that the bind inside QueryTable sees the filter's effect.
    ''' </summary>
    Private Sub btnQuery_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuery.Click

        Filter()
        QueryTable()

    End Sub

    Private Sub btnSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetup.Click

        ToggleSetup()

    End Sub

    ''' <summary>
    ''' Flips between the data view and the configuration view of the current Session("Mode"). Each
    ''' branch keys off the visibility of its own panel, so two calls return the page to where it
    ''' started. Any other mode value changes nothing.
    ''' </summary>
    Private Sub ToggleSetup()
        Select Case Session("Mode")
            Case "TABLE_MODE"
                If pnlSetup.Visible = True Then
                    ' The flag is cleared before redirecting so that the reloaded page does not
                    ' redirect again. Response.Redirect(url) ends the response, so nothing below
                    ' it runs.
                    If CBool(Session("ReloadTable")) = True Then
                        Session("ReloadTable") = "False"
                        Response.Redirect("Main.aspx")
                    Else
                        pnlSetup.Visible = False
                        pnlDBConnect.Visible = False
                        lblSQL.Visible = False
                        DataGrid1.Visible = True
                        btnFirstRec.Visible = True
                        btnPrevRec.Visible = True
                        btnNextRec.Visible = True
                        btnLastRec.Visible = True
                        btnSetup.Text = "Setup"
                    End If
                Else
                    ' The panels are placed by absolute TOP/LEFT styles, stacked so that setup,
                    ' connection and SQL label do not overlap.
                    pnlSetup.Style.Add("TOP", "50px")
                    pnlSetup.Style.Add("LEFT", "8px")
                    pnlDBConnect.Style.Add("TOP", "340px")
                    pnlDBConnect.Style.Add("LEFT", "8px")
                    lblSQL.Style.Add("TOP", "480px")
                    lblSQL.Style.Add("LEFT", "8px")

                    pnlSetup.Visible = True
                    pnlDBConnect.Visible = True
                    lblSQL.Visible = True
                    pnlSQLMode.Visible = False
                    DataGrid1.Visible = False
                    btnFirstRec.Visible = False
                    btnPrevRec.Visible = False
                    btnNextRec.Visible = False
                    btnLastRec.Visible = False
                    ' ShowConfig is called only after the setup panel has been made visible.
                    ShowConfig()
                    btnSetup.Text = "Data"
                End If
                ' Add New is offered only while the data view is showing.
                btnAddNew.Visible = Not (pnlSetup.Visible)
            Case "LOOKUP_MODE"
                If pnlSQLMode.Visible = True Then
                    pnlSQLMode.Visible = False
                    pnlDBConnect.Visible = False
                    DataGrid1.Visible = True
                    btnFirstRec.Visible = True
                    btnPrevRec.Visible = True
                    btnNextRec.Visible = True
                    btnLastRec.Visible = True
                    lblSQL.Visible = False
                    btnSetup.Text = "Setup"
                Else
                    ' GetBaseTables runs before LoadSQL, and LoadSQL then refills the lookup field
                    ' lists and SQL text. LoadSQL's result is ignored, so a missing .sql file just
                    ' leaves the panel as it was.
                    GetBaseTables()
                    pnlSQLMode.Style.Add("TOP", "50px")
                    pnlSQLMode.Style.Add("LEFT", "8px")
                    pnlDBConnect.Style.Add("TOP", "630px")
                    pnlDBConnect.Style.Add("LEFT", "8px")
                    lblSQL.Style.Add("TOP", "800px")
                    lblSQL.Style.Add("LEFT", "8px")
                    LoadSQL()

                    lblSQL.Visible = True
                    pnlSQLMode.Visible = True
                    pnlDBConnect.Visible = True
                    pnlSetup.Visible = False
                    DataGrid1.Visible = False
                    btnFirstRec.Visible = False
                    btnPrevRec.Visible = False
                    btnNextRec.Visible = False
                    btnLastRec.Visible = False

                    ' The connection string and page size come from a FILE_IO instance each time
                    ' the panel opens, replacing whatever the text box held.
                    Dim oFile_IO As New FILE_IO
                    SqlConnection1.ConnectionString = oFile_IO.CONNECTSTRING
                    txtPageSize.Text = oFile_IO.RECSPERPAGE

                    btnSetup.Text = "Data"
                End If
                btnAddNew.Visible = Not (pnlSQLMode.Visible)
        End Select


    End Sub

    ''' <summary>
    ''' Loads a saved lookup definition from two files named after the selected lookup. The .sql
    ''' file gives four lines: the SQL, the second SQL, the primary key name and a count. The .txt
    ''' file gives a field count, that many "text,value" lines, then the criteria, operator, sort
    ''' and go-last settings in a fixed order that the ReadLine calls must follow. It returns False
    ''' when either file is missing, and True otherwise, even after a parse error was reported.
    ''' </summary>
    Private Function LoadSQL() As Boolean

        Dim I As Integer
        Dim sItem, sLine, sFieldText, sFieldValue As String
        Dim lstItem As System.Web.UI.WebControls.ListItem
        Dim reader As StreamReader
        Dim fileName As String = MapLookupFile(drpLookupList.SelectedValue & ".sql")
        Dim fileName2 As String = MapLookupFile(drpLookupList.SelectedValue & ".txt")
        Dim iCount, iIndex As Integer

        txtLookupList.Text = drpLookupList.SelectedValue

        If File.Exists(fileName) Then
            reader = File.OpenText(fileName)
            Session("SQL") = reader.ReadLine
            lblSQL.Text = Session("SQL")
            Session("SQL2") = reader.ReadLine
            Session("PrimaryKeyName") = reader.ReadLine
            ' Implicit String-to-Integer conversion applies here; a non-numeric line throws, and
            ' that throw is outside the Try below. The .txt file's own count replaces this value.
            iCount = reader.ReadLine
            reader.Close()

            Session("hshFieldType") = hshFieldType
            Session("hshFieldSize") = hshFieldSize

            If File.Exists(fileName2) Then
                drpSelectedFields2.Items.Clear()
                drpCriteria.Items.Clear()
                drpSortField2.Items.Clear()
                reader = File.OpenText(fileName2)
                Try
                    iCount = reader.ReadLine
                    ' Each line splits at its first comma: "Cust Name,[Customers].[Name]" gives
                    ' text "Cust Name" and value "[Customers].[Name]". The value may contain
                    ' commas but the text may not. A line without a comma makes Substring(0, -1)
                    ' throw, which lands in the Catch.
                    For I = 1 To iCount
                        sLine = reader.ReadLine

                        sFieldText = sLine.Substring(0, sLine.IndexOf(","))
                        sFieldValue = sLine.Substring(sLine.IndexOf(",") + 1)

                        drpSelectedFields2.Items.Add(sFieldText)
                        ' FindByText returns the first match, so with duplicate texts the value is
                        ' set on the earlier item.
                        iIndex = drpSelectedFields2.Items.IndexOf(drpSelectedFields2.Items.FindByText(sFieldText))
                        drpSelectedFields2.Items(iIndex).Value = sFieldValue

                        drpCriteria.Items.Add(sFieldText)
                        drpSortField2.Items.Add(sFieldText)
                    Next
                    ' Stored as "True"/"False" text and converted to Boolean implicitly.
                    chkCriteria.Checked = reader.ReadLine
                    sItem = reader.ReadLine
                    ' A saved criteria field that no longer exists falls back to the first item.
                    lstItem = drpCriteria.Items.FindByText(sItem)
                    If lstItem Is Nothing Then
                        drpCriteria.SelectedIndex = 0
                    Else
                        drpCriteria.SelectedValue = sItem
                    End If
                    ' The operator is stored as a list index, not as text.
                    drpOperator2.SelectedIndex = reader.ReadLine
                    txtCriteria2.Text = reader.ReadLine
                    chkSortField.Checked = reader.ReadLine
                    sItem = reader.ReadLine
                    ' drpCriteria and drpSortField2 were filled with the same texts above, so this
                    ' lookup finds the sort field too.
                    lstItem = drpCriteria.Items.FindByText(sItem)
                    If lstItem Is Nothing Then
                        drpSortField2.SelectedIndex = 0
                    Else
                        drpSortField2.SelectedValue = sItem
                    End If
                    txtCriteriaBox.Text = reader.ReadLine
                    chkGoToLast.Checked = reader.ReadLine
                    Session("GoLast") = chkGoToLast.Checked
                Catch ex As Exception
                    ' Error.dat is rewritten on each failure, holding sSQL and the exception
                    ' message.
                    Dim sFileName As String = Server.MapPath("Error.dat")
                    Dim writer As StreamWriter = File.CreateText(sFileName)

                    writer.WriteLine(sSQL)
                    writer.WriteLine(ex.Message)
                    writer.Close()
                    ' Backslashes are doubled so the path survives inside the JavaScript string
                    ' literal: C:\app\Error.dat becomes C:\\app\\Error.dat.
                    sFileName = sFileName.Replace("\", "\\")
                    Response.Write("<script>alert('(13) ERROR: Problem parsing SQL. Please send the file """ & sFileName & """ for analysis!')</script>")
                Finally
                    ' Runs on success and on failure, so the .txt reader is always closed here.
                    reader.Close()
                End Try
                ' A checked criteria box with empty criteria text is unchecked, so no empty filter
                ' is applied later.
                If chkCriteria.Checked = True And txtCriteriaBox.Text.Length < 1 Then
                    chkCriteria.Checked = False
                    Response.Write("<script>alert('(14) WARNING: Criteria box is checked without any criteria!')</script>")
                End If
            Else
                Response.Write("<script>alert('""" & drpLookupList.SelectedValue & ".txt""" & " not exists!')</script>")
                Return False
            End If

            ' The base table is taken from the first field's value, between its leading "[" and
            ' the first "]". For "[Orders].[ID]", IndexOf("]") is 7, so Substring(1, 6) gives
            ' "Orders". An empty list or a value without "]" throws here.
            Session("BaseTable") = drpSelectedFields2.Items(0).Value.Substring(1, drpSelectedFields2.Items(0).Value.IndexOf("]") - 1)
            lblMode.Text = "Look-Up Mode (" & txtLookupList.Text & ")"

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Repeats the bind, save and toggle sequence that ends QueryTable, without its checks.
    ''' </summary>
    Private Sub chkHideID_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        BindDataGrid()
        Save_Settings()
        ToggleSetup()
    End Sub

#Region "Grid1 Events"

    ''' <summary>
    ''' Reads one record by primary key and turns each column into a read-only name/value row bound
    ''' to Datagrid2. The table name, record id and an ordinal-to-column-name map go into session
    ''' for later steps. Values are formatted by the type recorded in hshFieldType for each column.
    ''' </summary>
    Private Function GetDetails(ByVal sTable As String, ByVal sRec_ID As String) As System.Collections.ICollection
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader
        Dim rowDetails As DataRow
        Dim hshRetCol As Hashtable
        Dim FieldType, FieldSize, I As Integer
        Dim strConn As String = Session("ConnectString")
        Dim sPKName As String

        hshRetCol = New Hashtable
        Session("Table") = sTable
        Session("Rec_ID") = sRec_ID

        Dim conn As New SqlConnection(strConn)

        sPKName = Session("PrimaryKeyName")
        conn.Open()

        ' Also records the key column's type in hshFieldType by name.
        GetFieldTypeAndSize(sTable, sPKName, FieldType, FieldSize)
        ' The table name is bracketed and the key value is bound as @Rec_ID, while the key column
        ' name is inserted as it stands.
        sSQL = "SELECT * FROM [" & sTable & "] WHERE " & sPKName & "=@Rec_ID"

        cmd = New SqlCommand(sSQL, conn)
        cmd.Parameters.Add(New SqlParameter("@Rec_ID", sRec_ID))
        cmd.CommandType = CommandType.Text

        dr = cmd.ExecuteReader

        dt.Columns.Add(New DataColumn("Field Name", GetType(System.String)))
        dt.Columns.Add(New DataColumn("Field Value", GetType(System.String)))
        dt.Columns(0).ReadOnly = True
        dt.Columns(1).ReadOnly = True

        Try
            ' Only the first row is read. If no row matches, the first IsDBNull call throws and
            ' the Catch shows the message as an alert.
            dr.Read()
            hshFieldType = Session("hshFieldType")
            For I = 0 To dr.FieldCount - 1
                rowDetails = dt.NewRow
                rowDetails(0) = dr.GetName(I)
                hshRetCol(I) = rowDetails(0)
                If dr.IsDBNull(I) Then
                    rowDetails(1) = System.DBNull.Value
                Else
                    ' Most types pass through unchanged. Currency uses "c" (12.5 shows as $12.50
                    ' under en-US), Boolean becomes 0 or 1, and DBTimeStamp becomes a short date
                    ' via "d".
                    Select Case hshFieldType(dr.GetName(I))
                        Case OleDb.OleDbType.SmallInt
                            rowDetails(1) = dr.GetValue(I)
                        Case OleDb.OleDbType.Integer
                            rowDetails(1) = dr.GetValue(I)
                        Case OleDb.OleDbType.Double
                            rowDetails(1) = dr.GetValue(I)
                        Case OleDb.OleDbType.Currency
                            rowDetails(1) = Format(dr.GetValue(I), "c")
                        Case OleDb.OleDbType.Boolean
                            rowDetails(1) = Convert.ToInt16(dr.GetValue(I))
                        Case OleDb.OleDbType.UnsignedTinyInt
                            rowDetails(1) = dr.GetValue(I)
                        Case OleDb.OleDbType.BigInt
                            rowDetails(1) = dr.GetValue(I)
                        Case OleDb.OleDbType.DBTimeStamp
                            rowDetails(1) = Format(dr.GetValue(I), "d")
                        Case Else
                            rowDetails(1) = dr.GetValue(I)
                    End Select
                End If
                dt.Rows.Add(rowDetails)
            Next
        Catch ex As Exception
            Response.Write("<script>alert('ERROR! " & ex.Message & "')</script>")
        Finally
            dr.Close()
            conn.Close()
        End Try

        ' Maps column ordinal to column name, for example {0: "ID", 1: "Name"}.
        Session("hshRetCol") = hshRetCol

        Datagrid2.DataSource = dt
        Datagrid2.DataBind()

    End Function

    ''' <summary>
    ''' Takes the record id from the posted txtId field rather than from the clicked grid item. In
    ''' TABLE_MODE it shows the detail grid in place of the data grid. In LOOKUP_MODE it sets
    ''' Operation and Rec_ID in session and redirects.
    ''' </summary>
    Public Sub DataGrid1_Edit(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs)

        Dim sID As String

        ' Editing turns off go-to-last so that the next bind keeps the position.
        Session("EditFlag") = True
        Session("GoLast") = False
        DataGrid1.SelectedIndex = E.Item.ItemIndex
        sID = Nothing

        ' In VB, comparing Nothing with "" using = gives True, so the first test already covers a
        ' missing field.
        If Request.Form.Get("txtId") = "" Or Request.Form.Get("txtId") = Nothing Then
            Response.Write("<script>alert('No Record Selected!')</script>")
            Exit Sub
        Else
            sID = Request.Form.Get("txtId")

            sTableName = Session("Table")
            Select Case Session("Mode")
                Case "TABLE_MODE"
                    GetDetails(sTableName, sID)
                Case "LOOKUP_MODE"
                    Session("Operation") = "EditLookupRecord"
                    Session("Rec_ID") = sID
                    ' The redirect ends the response, so the view changes below apply only when
                    ' the mode is not LOOKUP_MODE.
                    Response.Redirect("Main.aspx")
            End Select
        End If

        ' Hides the list view and its navigation and shows the detail grid with its return button.
        DataGrid1.Visible = False
        btnFirstRec.Visible = False
        btnPrevRec.Visible = False
        btnNextRec.Visible = False
        btnLastRec.Visible = False
        btnSetup.Visible = False
        btnAddNew.Visible = False
        Datagrid2.Visible = True
        btnGrid.Visible = True

        btnGrid.Style.Add("LEFT", "0px")
        btnGrid.Style.Add("TOP", "20px")
        Datagrid2.Style.Add("LEFT", "0px")
        Datagrid2.Style.Add("TOP", "50px")

    End Sub

#End Region

    ''' <summary>
    ''' Scans the OLE DB COLUMNS schema of one table for the named field and returns its type and a
    ''' display size through ByRef. Column 13 is CHARACTER_MAXIMUM_LENGTH; an empty value gives 15.
    ''' Lengths over 255 are capped at 255, except Variant, Guid and Binary, which get 0. For
    ''' example, nvarchar(50) gives 50, and int gives 15.
    ''' </summary>
    Private Sub GetFieldTypeAndSize(ByVal sTable As String, ByVal sField As String, ByRef nFieldType As Integer, ByRef nFieldSize As Integer)

        Dim cn As New OleDb.OleDbConnection
        Dim I As Integer
        Dim dtSchema As DataTable
        cn.ConnectionString = Session("ConnectString2")
        cn.Open()
        ' Only the table restriction is set, so tables with the same name in other schemas also
        ' contribute rows. The first column name match wins.
        dtSchema = cn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, sTable, Nothing})
        For I = 0 To dtSchema.Rows.Count - 1
            If sField = dtSchema.Rows(I).Item("COLUMN_NAME").ToString Then
                nFieldType = dtSchema.Rows(I).Item("DATA_TYPE")
                If dtSchema.Rows(I).Item(13).ToString = "" Then
                    nFieldSize = 15
                    Exit For
                End If
                nFieldSize = Convert.ToInt32(dtSchema.Rows(I).Item(13))
                If nFieldSize > 255 Then
                    If nFieldType = OleDb.OleDbType.Variant Or nFieldType = OleDb.OleDbType.Guid Or nFieldType = OleDb.OleDbType.Binary Then
                        nFieldSize = 0
                    Else
                        nFieldSize = 255
                    End If
                End If
                Exit For
            End If
        Next
        ' When no column matches, the ByRef arguments stay unchanged and the caller's incoming
        ' type is what gets recorded.
        hshFieldType(sField) = nFieldType
        cn.Close()

    End Sub

End Class
