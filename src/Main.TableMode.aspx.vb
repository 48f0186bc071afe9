Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Data.OleDb

Partial Public Class WebForm1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Loads the four connection settings from session, opens the OLE DB connection held in the cn
    ''' field and fills drpTables with every table of type "TABLE". For each table it also asks for
    ''' the primary key in the dbo schema of the session database and records the first key row in
    ''' DBPrimaryKeys. When chkShowPrimary is checked, only tables that returned a key row are
    ''' listed. If the connection fails to open, it writes an alert script and returns with
    ''' drpTables unchanged.
    ''' </summary>
    Private Sub GetTables()

        sServerName = Session("ServerName")
        sUserName = Session("UserName")
        sPassword = Session("Password")
        sDatabase = Session("Database")

        ' A blank password is accepted; only server, user and database must be set.
        ' Response.Redirect with one argument ends the request, so nothing below runs when one of
        ' them is empty.
        If sServerName = "" Or sUserName = "" Or sDatabase = "" Then
            Response.Redirect("Main.aspx")
        End If

        Dim bConnect_Open_Error As Boolean = False

        cn.ConnectionString = "Provider=SQLOLEDB; workstation id=" & sServerName & ";packet size=4096;user id=" & sUserName & ";password=" & sPassword & ";data source=" & sServerName & ";persist security info=False;initial catalog=" & sDatabase

        ' GetFields and the look-up handlers open cn from this stored string rather than
        ' rebuilding it, so one of the table-listing methods must have run earlier in the session.
        Session("ConnectString2") = cn.ConnectionString

        Try
            cn.Open()
        Catch e As Exception
            bConnect_Open_Error = True
        Finally

        End Try
        If bConnect_Open_Error = True Then
            Response.Write("<script>alert('Error opening database connection.  Make sure that the server name, database name, user name, and password you supplied are valid!')</script>")
            Exit Sub
        End If
        Dim I As Integer
        Dim dt As DataTable
        Dim dtPKs As DataTable

        ' The restriction array follows the OLE DB order catalog, schema, name, type, and the
        ' "TABLE" type keeps views and system tables out of the list.
        dt = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        drpTables.Items.Clear()

        For I = 0 To dt.Rows.Count - 1
            ' Primary_Keys restrictions are catalog, schema and table, so a table outside the dbo
            ' schema returns no rows here and counts as keyless.
            dtPKs = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, New Object() {sDatabase, "dbo", dt.Rows(I).Item("TABLE_NAME").ToString})
            If dtPKs.Rows.Count > 0 Then
                ' Columns 2 and 3 of the primary-key rowset are the table name and the key column.
                ' Only row 0 is used, so a composite key contributes just its first column.
                DBPrimaryKeys.add(dtPKs.Rows(0).Item(2).ToString, dtPKs.Rows(0).Item(3).ToString)
            End If

            ' With the box unchecked every table is listed; with it checked, only keyed ones are.
            ' For example, tables A (keyed) and B (keyless) give "A, B" unchecked and just "A"
            ' checked.
            If chkShowPrimary.Checked = False Then
                drpTables.Items.add(dt.Rows(I).Item("TABLE_NAME").ToString)
            ElseIf dtPKs.Rows.Count > 0 Then
                drpTables.Items.add(dt.Rows(I).Item("TABLE_NAME").ToString)
            End If
        Next

        cn.Close()

    End Sub


    ''' <summary>
    ''' Fills drpBaseTables and drpLinkTables with the same full table list and stores the first
    ''' table's primary key in Session("BaseTablePrimaryKeyName"). It then loads that table's
    ''' columns into both field boxes through GetTableFields. If a look-up list file exists for the
    ''' database named in txtDatabase, it fills drpLookupList from it and changes the mode label.
    ''' Unlike GetTables, it neither checks the settings nor traps a failed open, so a connection
    ''' error propagates to the caller.
    ''' </summary>
    Private Sub GetBaseTables()

        Dim dt As DataTable
        Dim dtPKs As DataTable

        sServerName = Session("ServerName")
        sUserName = Session("UserName")
        sPassword = Session("Password")
        sDatabase = Session("Database")

        cn.ConnectionString = "Provider=SQLOLEDB; workstation id=" & sServerName & ";packet size=4096;user id=" & sUserName & ";password=" & sPassword & ";data source=" & sServerName & ";persist security info=False;initial catalog=" & sDatabase
        Session("ConnectString2") = cn.ConnectionString

        cn.Open()

        Dim I As Integer

        dt = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        drpBaseTables.Items.Clear()
        drpLinkTables.Items.Clear()
        For I = 0 To dt.Rows.Count - 1
            dtPKs = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, New Object() {sDatabase, "dbo", dt.Rows(I).Item("TABLE_NAME").ToString})
            drpBaseTables.Items.Add(dt.Rows(I).Item("TABLE_NAME").ToString)
            drpLinkTables.Items.Add(dt.Rows(I).Item("TABLE_NAME").ToString)
        Next
        ' Items(0) assumes at least one table was listed; an empty database makes this line throw.
        dt = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, New Object() {sDatabase, "dbo", drpBaseTables.Items(0).ToString})
        If dt.Rows.Count > 0 Then
            Session("BaseTablePrimaryKeyName") = dt.Rows(0).Item(3).ToString()
        Else
            Response.Write("<script>alert('No primary key!')</script>")
        End If

        cn.Close()

        ' Box 0 fills drpBaseFields and drpSortField2, and box 1 fills drpLinkFields, so both
        ' sides start out showing the first table's columns.
        GetTableFields(drpBaseTables.Items(0).ToString(), 0)
        GetTableFields(drpBaseTables.Items(0).ToString(), 1)

        'Check to see if there is a record look-up list
        Dim sLookupFile As String
        Dim nRecOrd As Integer
        Dim sLookupRec As String
        Dim file_reader As IO.StreamReader


        ' MapAppFile throws an HttpException if the database text would place the file outside the
        ' application folder. The file's first line is the index to select, and each following
        ' line is one entry.
        sLookupFile = MapAppFile(txtDatabase.Text & "-LookupList.lst")
        If IO.File.Exists(sLookupFile) Then

            drpLookupList.Items.Clear()

            file_reader = IO.File.OpenText(sLookupFile)
            ' With Option Strict Off the line text converts to Integer here, so a non-numeric
            ' first line throws an InvalidCastException.
            nRecOrd = file_reader.ReadLine
            sLookupRec = file_reader.ReadLine
            drpLookupList.Items.Add(sLookupRec)
            ' Comparing with vbNullString is true both at end of file (Nothing) and on an empty
            ' line, so the list ends at the first blank line.
            Do Until sLookupRec = vbNullString
                sLookupRec = file_reader.ReadLine
                If sLookupRec <> vbNullString Then
                    drpLookupList.Items.Add(sLookupRec)
                End If
            Loop
            file_reader.Close()
            ' An index outside the loaded entries, e.g. 5 with three entries, makes SelectedIndex
            ' throw an ArgumentOutOfRangeException.
            drpLookupList.SelectedIndex = nRecOrd
            lblMode.Text = "Look-Up Mode (" & txtLookupList.Text & ")"
        End If
    End Sub

    ''' <summary>
    ''' Fills one side of the field boxes with the column names of sTable, clearing that side first.
    ''' nBox 0 fills drpBaseFields and drpSortField2; any other value fills only drpLinkFields. The
    ''' connection string and Session("ConnectString2") are rebuilt from session on each call.
    ''' </summary>
    Private Sub GetTableFields(ByVal sTable As String, ByVal nBox As Integer)
        Dim I As Integer
        Dim dt As DataTable

        sServerName = Session("ServerName")
        sUserName = Session("UserName")
        sPassword = Session("Password")
        sDatabase = Session("Database")

        cn.ConnectionString = "Provider=SQLOLEDB; workstation id=" & sServerName & ";packet size=4096;user id=" & sUserName & ";password=" & sPassword & ";data source=" & sServerName & ";persist security info=False;initial catalog=" & sDatabase
        Session("ConnectString2") = cn.ConnectionString
        cn.Open()

        If nBox = 0 Then
            drpBaseFields.Items.Clear()
            drpSortField2.Items.Clear()
        Else
            drpLinkFields.Items.Clear()
        End If

        dt = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, sTable, Nothing})

        For I = 0 To dt.Rows.Count - 1
            If nBox = 0 Then
                drpBaseFields.Items.Add(dt.Rows(I).Item("COLUMN_NAME").ToString)
                drpSortField2.Items.Add(dt.Rows(I).Item("COLUMN_NAME").ToString)
            Else
                drpLinkFields.Items.Add(dt.Rows(I).Item("COLUMN_NAME").ToString)
            End If

        Next

        cn.Close()

    End Sub

    ''' <summary>
    ''' Opens cn from Session("ConnectString2"), so a method that stores that string must have run
    ''' first. It shows the first primary-key column of sTable in lblPrimaryKey and
    ''' Session("PrimaryKeyName"), or "None" and Nothing when there is none. It then fills
    ''' drpColumns and drpSortField and builds hshFieldType and hshFieldSize, both kept in session
    ''' for later postbacks.
    ''' </summary>
    Private Sub GetFields(ByVal sTable As String)
        'This function will place the NT Database field list into a drop-down box.

        cn.ConnectionString = Session("ConnectString2")
        cn.Open()

        drpColumns.Items.Clear()
        drpSortField.Items.Clear()
        hshFieldType.Clear()

        Dim I As Integer
        Dim dt As DataTable

        dt = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, New Object() {sDatabase, "dbo", sTable})

        If dt.Rows.Count > 0 Then
            lblPrimaryKey.Text = dt.Rows(0).Item(3).ToString
            Session("PrimaryKeyName") = lblPrimaryKey.Text
        Else
            lblPrimaryKey.Text = "None"
            Session("PrimaryKeyName") = Nothing
        End If

        dt = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, sTable, Nothing})

        ' DATA_TYPE holds an OLE DB type code, which BindDataGrid and the update handlers compare
        ' with OleDbType members. Column 13 of the COLUMNS rowset is the maximum character length;
        ' it is DBNull, and so becomes "", for non-character columns.
        For I = 0 To dt.Rows.Count - 1
            drpColumns.Items.Add(dt.Rows(I).Item("COLUMN_NAME").ToString)
            drpSortField.Items.Add(dt.Rows(I).Item("COLUMN_NAME").ToString)

            'Get field types
            hshFieldType(dt.Rows(I).Item("COLUMN_NAME").ToString) = dt.Rows(I).Item("DATA_TYPE")

            'Get field sizes
            hshFieldSize(dt.Rows(I).Item(3).ToString) = dt.Rows(I).Item(13).ToString   'Populate field width and precision array
        Next

        Session("hshFieldType") = hshFieldType
        Session("hshFieldSize") = hshFieldSize

        cn.Close()

    End Sub


    ''' <summary>
    ''' Appends the field names in "&lt;sTableFields&gt;.dat" to drpSelectedFields without clearing
    ''' it, one name per line, stopping at the first blank line or end of file. It returns False
    ''' when the file is missing or empty and True otherwise. Save_Settings writes this file from
    ''' the same list, so callers pass the bare table name.
    ''' </summary>
    Private Function bLoad_SelectedFields(ByVal sTableFields As String) As Boolean
        Dim file_reader As IO.StreamReader
        Dim sSelectedField As String

        'See if file exists
        sTableFields = MapAppFile(sTableFields & ".dat")

        If IO.File.Exists(sTableFields) Then
            Try
                file_reader = IO.File.OpenText(sTableFields)
                sSelectedField = file_reader.ReadLine()
                If sSelectedField Is Nothing Then
                    file_reader.Close()
                    Return False
                Else
                    drpSelectedFields.Items.Add(sSelectedField)
                End If
                Do Until sSelectedField = vbNullString
                    sSelectedField = file_reader.ReadLine()
                    If sSelectedField = vbNullString Then
                        Exit Do
                    End If
                    drpSelectedFields.Items.Add(sSelectedField)
                    ' Only lines after the first are compared with the key label; BindDataGrid's
                    ' table switch already stores ordinal 0 for a key listed first. The ordinal is
                    ' the item's position, e.g. the third line gives 2.
                    If sSelectedField = lblPrimaryKey.Text Then
                        nPrimaryKeyOrdinal = drpSelectedFields.Items.Count - 1
                        Session("PrimaryKeyOrdinal") = nPrimaryKeyOrdinal
                    End If
                Loop
                Return True
            Catch ex As System.InvalidCastException
                ' Cast errors are rethrown wrapped, with the original as inner exception; any
                ' other exception propagates unchanged.
                Throw New System.Data.StrongTypingException(ex.ToString, ex)
            Finally
                If Not file_reader Is Nothing Then file_reader.Close()
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maps sFile with Server.MapPath and returns the full physical path only when it lies strictly
    ''' inside the application folder; otherwise it throws an HttpException. GetFullPath resolves
    ''' ".." segments before the check. The base is forced to end in a separator, so
    ''' "C:\siteOld\x.dat" does not pass for base "C:\site". The comparison ignores case, and the
    ''' length test refuses the folder itself.
    ''' </summary>
    Private Function MapAppFile(ByVal sFile As String) As String
        Dim sBase As String = IO.Path.GetFullPath(Request.PhysicalApplicationPath)
        Dim sPath As String = IO.Path.GetFullPath(Server.MapPath(sFile))
        If Not sBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
            sBase = sBase & IO.Path.DirectorySeparatorChar
        End If
        If sPath.Length <= sBase.Length OrElse String.Compare(sPath, 0, sBase, 0, sBase.Length, True) <> 0 Then
            Throw New System.Web.HttpException("The file path is outside the application folder.")
        End If
        Return sPath
    End Function

    ' A look-up's files stay in the page's folder, whatever folders its name names.
    Private Function MapLookupFile(ByVal sFile As String) As String
        ' The name is mapped, cut to its last segment, then mapped again relative to the current
        ' page, so "sub/dir/x.lst" resolves to "x.lst" beside the page.
        Return Server.MapPath(IO.Path.GetFileName(Server.MapPath(sFile)))
    End Function

    ''' <summary>
    ''' Rewrites the configuration file named by FIO.CONFIGFILENAME with one setting per line in a
    ''' fixed sequence, then rewrites "&lt;table&gt;.dat" with the selected field names. The lines
    ''' carry no labels, so each setting is known only by its position. The connection settings are
    ''' reread from session first so that the file reflects the stored values.
    ''' </summary>
    Private Sub Save_Settings()

        sServerName = Session("ServerName")
        sUserName = Session("UserName")
        sPassword = Session("Password")
        sDatabase = Session("Database")

        Dim FIO As FILE_IO
        Dim I As Integer

        FIO = New FILE_IO

        Dim file_config As IO.StreamWriter = IO.File.CreateText(FIO.CONFIGFILENAME)

        'file_config.WriteLine(TABLE_MODE or LOOK-UP modes
        file_config.WriteLine(Session("Mode"))

        'file_config.WriteLine(sServer)
        file_config.WriteLine(sServerName)

        'file_config.WriteLine(sDatabase)
        file_config.WriteLine(sDatabase)

        'file_config.WriteLine(UserName)
        file_config.WriteLine(sUserName)

        'file_config.WriteLine(Password)
        file_config.WriteLine(sPassword)

        'file_config.WriteLine(TRUE or FALSE)
        file_config.WriteLine(chkShowPrimary.Checked)
        ' Boolean values are written in their string form, "True" or "False".
        file_config.WriteLine(chkNoFilter.Checked)
        file_config.WriteLine(drpTables.SelectedValue)
        file_config.WriteLine(drpColumns.SelectedValue)
        file_config.WriteLine(drpSelectedFields.SelectedValue)
        file_config.WriteLine(drpOperator.SelectedIndex)
        file_config.WriteLine(txtCriteria.Text)
        file_config.WriteLine(sCriteriaS)
        file_config.WriteLine(drpSortField.SelectedValue)
        ' Every caller shown runs BindDataGrid just before this, so sSQL is the query that was
        ' last bound.
        file_config.WriteLine(sSQL)
        file_config.WriteLine(txtPageSize.Text)

        file_config.Close()

        Dim SelectListFile As String
        SelectListFile = drpTables.SelectedValue & ".dat"

        ' A table name that maps outside the application folder makes MapAppFile throw here, after
        ' the configuration file has already been written.
        file_config = IO.File.CreateText(MapAppFile(SelectListFile))
        For I = 0 To drpSelectedFields.Items.Count - 1
            file_config.WriteLine(drpSelectedFields.Items(I))
        Next
        file_config.Close()

    End Sub


    ''' <summary>
    ''' A new table reloads its columns, key and type map, turns the filter off and sets
    ''' bTableSwitch. That flag makes BindDataGrid rebuild drpSelectedFields as the key plus one
    ''' displayable column, ordered by the key. Settings are saved after binding so that sSQL holds
    ''' the new query.
    ''' </summary>
    Private Sub drpTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles drpTables.SelectedIndexChanged

        GetFields(drpTables.SelectedItem.Value)

        chkNoFilter.Checked = True
        bTableSwitch = True
        BindDataGrid()

        Save_Settings()

    End Sub

    ''' <summary>
    ''' Refills the table list under the new rule and loads the first listed table's columns,
    ''' dropping the previous table choice. Items(0) and Items(1) need at least one listed table and
    ''' two columns; with fewer, these lines throw. With bTableSwitch set, BindDataGrid clears
    ''' drpSelectedFields again and rebuilds it from the key.
    ''' </summary>
    Private Sub chkShowPrimary_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowPrimary.CheckedChanged
        GetTables()

        GetFields(drpTables.Items(0).Text)
        chkNoFilter.Checked = True

        drpSelectedFields.Items.Clear()

        drpSelectedFields.Items.Add(drpColumns.Items(0).Text)
        drpSelectedFields.Items.Add(Me.drpColumns.Items(1).Text)
        bTableSwitch = True
        BindDataGrid()

        Save_Settings()

    End Sub

    ''' <summary>
    ''' Unchecks the no-filter box first so that BindDataGrid applies the criteria. It then runs
    ''' Filter, rebinds, saves and updates the filter colours, in that order.
    ''' </summary>
    Private Sub btnFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilter.Click

        chkNoFilter.Checked = False
        sTableName = Session("Table")
        sSortField = Session("SortField")

        Filter()

        hshFieldType = Session("hshFieldType")
        BindDataGrid()
        Save_Settings()
        ToggleFilterColors()

    End Sub

    ''' <summary>
    ''' Counts and loads the selected table's rows into DataGrid1 through a local SqlConnection from
    ''' Session("ConnectString"); inside this method that local hides the OLE DB cn field. The count
    ''' and the grid query share one filter rule. A bind that fails on a page index past the end is
    ''' retried on page 0. Any other failure is logged and alerted, and the method ends before
    ''' lblSQL and Session("SQL") are set.
    ''' </summary>
    Private Sub BindDataGrid()

        Dim I As Integer, sFieldList As String
        Dim nColumn As Integer
        Dim Cmd As SqlCommand
        Dim cn As SqlConnection
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        Dim nResetFirstPage As Integer

        Dim sPrimaryKeyName As String = Session("PrimaryKeyName")

        sCriteriaS = Session("CriteriaS")
        hshFieldType = Session("hshFieldType")

        cn = New SqlConnection(Session("ConnectString"))

        cn.Open()
        ' The same test picks the WHERE clause for the grid query below, so the shown count
        ' matches the rows bound. An empty criteria string counts as no filter.
        If chkNoFilter.Checked = True Or sCriteriaS = "" Then
            ' Identifiers go in brackets with "]" doubled, so a table named "a]b" becomes
            ' "[a]]b]".
            Cmd = New SqlCommand("SELECT COUNT(*) FROM [" & Replace(drpTables.SelectedValue, "]", "]]") & "]", cn)
        Else
            Cmd = New SqlCommand("SELECT COUNT(*) FROM [" & Replace(drpTables.SelectedValue, "]", "]]") & "] WHERE " & sCriteriaS, cn)
        End If

        lRecCount = Cmd.ExecuteScalar()
        Session("lRecCount") = lRecCount
        cn.Close()

        ' "#,##0" groups thousands, e.g. 12345 shows as "12,345 records" with the culture's
        ' separator.
        lblNumRecs.Text = Format(lRecCount, "#,##0") & " records"

        'Determine whether table primary key is being displayed
        If bTableSwitch Then
            ' On a table switch the list is reset to the key (ordinal 0) plus the first column
            ' that is not variant, GUID, binary or the key. For columns Id (key), RowGuid (Guid),
            ' Name, nColumn stops at 2 and the list becomes " [Id],[Name]". If every column is
            ' skipped, nColumn runs past the end and Items(nColumn) throws.
            sFieldList = " [" & Replace(sPrimaryKeyName, "]", "]]") & "]," 'Need primary key for Update and Entire Record data retrieval
            drpSelectedFields.Items.Clear()
            Session("PrimaryKeyOrdinal") = 0
            drpSelectedFields.Items.Add(sPrimaryKeyName)
            nColumn = 0
            Do While Me.hshFieldType(Me.drpColumns.Items(nColumn).Text) = OleDbType.Variant Or Me.hshFieldType(Me.drpColumns.Items(nColumn).Text) = OleDbType.Guid Or Me.hshFieldType(Me.drpColumns.Items(nColumn).Text) = OleDbType.Binary Or Me.drpColumns.Items(nColumn).Text = sPrimaryKeyName
                nColumn = nColumn + 1
            Loop
            Dim ValueIfNotFound As System.Web.UI.WebControls.ListItem
            ' Here the list holds only the key, and column nColumn is not the key, so the first
            ' pass adds column nColumn and exits. That matches the name appended to sFieldList
            ' below.
            For I = nColumn To Me.drpColumns.Items.Count - 1
                ValueIfNotFound = Me.drpSelectedFields.Items.FindByText(Me.drpColumns.Items(I).Text)
                If ValueIfNotFound Is Nothing Then
                    drpSelectedFields.Items.Add(Me.drpColumns.Items(I).Text)
                    Exit For
                End If
            Next

            sFieldList = sFieldList & "[" & Replace(Me.drpColumns.Items(nColumn).Text, "]", "]]") & "]"
        Else
            ' Otherwise the grid shows drpSelectedFields in list order, which needs at least one
            ' item. For example, Id, Name, City gives " [Id],[Name] ,[City] ".
            sFieldList = " [" & Replace(drpSelectedFields.Items(0).Text, "]", "]]") & "]"
            For I = 1 To drpSelectedFields.Items.Count - 1
                sFieldList = sFieldList & ",[" & Replace(drpSelectedFields.Items(I).Text, "]", "]]") & "] "
            Next

        End If


        ' Four queries result: with or without the WHERE clause, ordered by the key after a table
        ' switch or by drpSortField otherwise.
        If chkNoFilter.Checked = True Or sCriteriaS = "" Then
            If bTableSwitch Then
                sSQL = "SELECT " & sFieldList & " FROM [" & Replace(drpTables.SelectedValue, "]", "]]") & "] ORDER BY [" & Replace(sPrimaryKeyName, "]", "]]") & "]"
            Else
                sSQL = "SELECT " & sFieldList & " FROM [" & Replace(drpTables.SelectedValue, "]", "]]") & "] ORDER BY [" & Replace(drpSortField.SelectedValue, "]", "]]") & "]"
            End If
        Else
            If bTableSwitch Then
                sSQL = "SELECT " & sFieldList & " FROM [" & Replace(drpTables.SelectedValue, "]", "]]") & "] WHERE " & sCriteriaS & " ORDER BY [" & Replace(sPrimaryKeyName, "]", "]]") & "]"
            Else
                sSQL = "SELECT " & sFieldList & " FROM [" & Replace(drpTables.SelectedValue, "]", "]]") & "] WHERE " & sCriteriaS & " ORDER BY [" & Replace(drpSortField.SelectedValue, "]", "]]") & "]"
            End If
        End If

        da = New SqlDataAdapter(sSQL, cn)
        ds = New DataSet
        da.Fill(ds)
        DataGrid1.DataSource = ds

        ' If the data now has fewer pages than the stored index, e.g. index 3 with 5 rows and page
        ' size 10, the bind fails. That case is caught below and retried at page 0.
        Try
            DataGrid1.DataBind()
            ' Mono's DataGrid shows an empty page where .NET's raises this error for a page index past the last page.
            If DataGrid1.CurrentPageIndex > 0 And DataGrid1.CurrentPageIndex >= DataGrid1.PageCount Then Throw New HttpException("Invalid CurrentPageIndex value. It must be >= 0 and < the PageCount.")
        Catch ex As Exception
            Dim sError As String
            Dim file_config As IO.StreamWriter
            sError = Server.MapPath("Error.dat")
            file_config = IO.File.CreateText(sError)
            file_config.WriteLine(ex.Message)
            file_config.Close()
            ' Backslashes are doubled so that the Windows path survives inside the JavaScript
            ' string literal of the alert.
            sError = sError.Replace("\", "\\")

            ' The message prefix is the only test for the page-index case, so it must match both
            ' the runtime's text and the exception thrown above.
            If ex.Message.StartsWith("Invalid CurrentPageIndex value") Then
                nResetFirstPage = 1
            Else
                Response.Write("<script>alert('(16) ERROR: Problem binding data source to datagrid! See """ & sError & """ for more information')</script>")
                Exit Sub
            End If
        End Try

        ' The retry binds page 0; a second failure is logged and alerted the same way, with code
        ' 17.
        If nResetFirstPage = 1 Then
            Try
                DataGrid1.CurrentPageIndex = 0
                DataGrid1.DataBind()
            Catch ex As Exception
                Dim sError As String
                Dim file_config As IO.StreamWriter
                sError = Server.MapPath("Error.dat")
                file_config = IO.File.CreateText(sError)
                file_config.WriteLine(ex.Message)
                file_config.Close()
                sError = sError.Replace("\", "\\")
                Response.Write("<script>alert('(17) ERROR: Problem resetting page index! See """ & sError & """ for more information')</script>")
                Exit Sub
            End Try
        End If
        ' This is reached only after a successful bind, so the label and session show the query
        ' now in the grid.
        lblSQL.Text = sSQL
        Session("SQL") = sSQL

        lblMode.Text = "Table Mode [" & drpTables.SelectedValue & "]"

    End Sub

    ''' <summary>
    ''' Unchecking the box rebuilds the criteria with Filter before binding. Checking it leaves
    ''' Session("CriteriaS") in place and only makes BindDataGrid skip the WHERE clause.
    ''' </summary>
    Private Sub chkNoFilter_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkNoFilter.CheckedChanged
        If Not chkNoFilter.Checked Then Filter()
        BindDataGrid()
        Save_Settings()
        ToggleFilterColors()
    End Sub

    ''' <summary>
    ''' Moves to the page chosen in the pager and rebinds with BindDataGrid in table mode or
    ''' ExecuteSQL in look-up mode; any other mode rebinds nothing. The index is saved after the
    ''' rebind, so a reset to page 0 inside BindDataGrid is what gets stored.
    ''' </summary>
    Public Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)

        Session("GoLast") = False
        DataGrid1.CurrentPageIndex = e.NewPageIndex
        Select Case Session("Mode")
            Case "TABLE_MODE"
                BindDataGrid()
            Case "LOOKUP_MODE"
                ExecuteSQL()
        End Select

        Session("CurrentPageIndex") = DataGrid1.CurrentPageIndex

    End Sub

    Private Sub btnLastRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLastRec.Click
        Session("GoLast") = False
        DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
        Session("CurrentPageIndex") = DataGrid1.CurrentPageIndex

        Select Case Session("Mode")
            Case "TABLE_MODE"
                BindDataGrid()
            Case "LOOKUP_MODE"
                ExecuteSQL()
        End Select
    End Sub

    Private Sub btnFirstRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirstRec.Click
        Session("GoLast") = False
        DataGrid1.CurrentPageIndex = 0
        Session("CurrentPageIndex") = DataGrid1.CurrentPageIndex
        Select Case Session("Mode")
            Case "TABLE_MODE"
                BindDataGrid()
            Case "LOOKUP_MODE"
                ExecuteSQL()
        End Select
    End Sub

    Private Sub btnNextRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextRec.Click
        Session("GoLast") = False
        ' On the last page the click does nothing, which keeps the index inside the page range.
        If DataGrid1.CurrentPageIndex >= DataGrid1.PageCount - 1 Then Exit Sub
        DataGrid1.CurrentPageIndex += 1
        Session("CurrentPageIndex") = DataGrid1.CurrentPageIndex
        Select Case Session("Mode")
            Case "TABLE_MODE"
                BindDataGrid()
            Case "LOOKUP_MODE"
                ExecuteSQL()
        End Select
    End Sub

    Private Sub btnPrevRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevRec.Click
        Session("GoLast") = False
        If DataGrid1.CurrentPageIndex <= 0 Then Exit Sub
        DataGrid1.CurrentPageIndex -= 1
        Session("CurrentPageIndex") = DataGrid1.CurrentPageIndex
        Select Case Session("Mode")
            Case "TABLE_MODE"
                BindDataGrid()
            Case "LOOKUP_MODE"
                ExecuteSQL()
        End Select
    End Sub


End Class
