Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI.WebControls

Partial Public Class WebForm1
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Session("Mode") decides what Cancel undoes. In table mode it hides the single-field editor
    ''' and shows the record grid and the grid button again. In lookup mode it drops the pending
    ''' operation and reloads the page. With any other or unset mode nothing happens.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Select Case Session("Mode")

            Case "TABLE_MODE"

                Datagrid2.Visible = True
                CustomValidator1.Visible = False
                txtFieldValue.Visible = False
                btnCancel.Visible = False
                btnUpdate.Visible = False
                btnGrid.Visible = True

            Case "LOOKUP_MODE"

                ' Operation is cleared before the redirect, so Main.aspx does not reopen the add
                ' form it was building.
                Session("Operation") = Nothing
                Response.Redirect("Main.aspx")

        End Select

    End Sub


    ''' <summary>
    ''' Rejects a value longer than the limit kept in Session("FieldSize"). For example, with a
    ''' limit of 10 and the entry "hello world" (11 characters), the check fails with "Maximum
    ''' characters allowed=10; Characters entered=11". An unset FieldSize converts to 0, so then any
    ''' non-empty entry fails.
    ''' </summary>
    Private Sub CustomValidator1_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles CustomValidator1.ServerValidate

        Dim sFieldValue As String
        Dim nFieldSize As Integer

        sFieldValue = args.Value
        nFieldSize = CType(Session("FieldSize"), Integer)
        If sFieldValue.Length > nFieldSize Then
            args.IsValid = False
            ' The validator is repositioned only when it has a message to show.
            CustomValidator1.Style.Add("TOP", "3px")
            CustomValidator1.Style.Add("LEFT", "70px")
            CustomValidator1.ErrorMessage = "ERROR!!!  Maximum characters allowed=" + CType(nFieldSize, String) + "; Characters entered=" + CType(sFieldValue.Length, String)

        Else
            args.IsValid = True
        End If
        ' The length is stored whether or not the value passed, so other handlers can read it even
        ' after a failure.
        Session("ValueLength") = sFieldValue.Length

    End Sub


    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged


    End Sub


    ''' <summary>
    ''' The button works in two stages, and its caption holds the stage. While it reads "New
    ''' Record", a click only records an Operation and reloads Main.aspx so that page can build the
    ''' entry form. Any other caption means the form is showing, and the click builds and runs an
    ''' INSERT from the generated controls objLabelN (column name) and objBoxN (value), where N is
    ''' the same index for both.
    ''' </summary>
    Private Sub btnAddNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddNew.Click

        Dim PrimaryKeyName As String
        Dim i As Integer
        Dim oCheck As Label
        Dim sFieldName As String
        Dim sFieldValue As String
        Dim oConnect As SqlConnection
        Dim oCommand As SqlCommand
        Dim oStreamWriter As StreamWriter
        Dim sFileName As String
        Dim nFieldSize As Integer
        Dim nFieldType As Integer
        Dim oTextBox As TextBox
        Dim oCheckBox As CheckBox
        Dim oLabel As Label
        Dim sFieldList As String
        Dim sFieldValues As String

        '---------------GET PRIMARY FIELD NAME
        PrimaryKeyName = CType(Session("PrimaryKeyName"), String)
        ' The key name is expected as "[Table].[Field]". Skipping two characters past the dot and
        ' then dropping the last character leaves the bare field name. For example,
        ' "[Orders].[OrderID]" becomes "OrderID]" and then "OrderID".
        sFieldName = PrimaryKeyName.Substring(PrimaryKeyName.IndexOf(".") + 2)
        sFieldName = sFieldName.Remove(sFieldName.Length - 1, 1)

        ' The type and size tables live in the session between postbacks and are put back into the
        ' shared page fields here.
        hshFieldType = CType(Session("hshFieldType"), Hashtable)
        hshFieldSize = CType(Session("hshFieldSize"), Hashtable)

        If btnAddNew.Text = "New Record" Then '----New Record mode
            Select Case Session("Mode")
                Case "TABLE_MODE"
                    Session("Operation") = "AddNew"

                Case "LOOKUP_MODE"
                    Session("Operation") = "AddNewLookupRecord"

            End Select
            ' Redirect ends this request; Main.aspx reads Session("Operation") to decide which
            ' entry form to build.
            Response.Redirect("Main.aspx")

        Else '----Regular NEW RECORD which saves the values in the script boxes into the SQL Server
            Select Case Session("Mode")
                Case "TABLE_MODE"
                    '--------ADD TO TABLE CODE


                    sTableName = CType(Session("Table"), String)
                    Dim sConnectionString As String
                    sConnectionString = CType(Session("ConnectString"), String)
                    oConnect = New SqlConnection(sConnectionString)
                    oCommand = New SqlCommand

                    ' The number of entries in the size table gives the number of control indices
                    ' to probe. A missing label is skipped, so gaps in the numbering are
                    ' tolerated.
                    For i = 0 To hshFieldSize.Count - 1
                        oCheck = CType(Me.Page.FindControl("objLabel" + i.ToString), Label)
                        '---------------CHECK FOR VALID LABEL CONTROL
                        If Not oCheck Is Nothing Then '---------------CHECK FOR VALID LABEL CONTROL
                            '---------------OBTAIN FIELDNAME FROM LABELS
                            sFieldList = sFieldList + "[" + oCheck.Text + "],"
                            '---------------ADD FIELD VALUE FROM TEXTBOX
                            If hshFieldType(oCheck.Text) = OleDb.OleDbType.Boolean Then '---bit fields
                                ' Bit columns are read from a checkbox and written into the SQL as
                                ' a literal. Convert.ToDecimal turns True into "1" and False into
                                ' "0".
                                oCheckBox = CType(Me.Page.FindControl("objBox" & i.ToString()), CheckBox)
                                sFieldValues = sFieldValues + Convert.ToDecimal(oCheckBox.Checked).ToString + ","
                            Else
                                oTextBox = CType(Me.Page.FindControl("objBox" & i.ToString()), TextBox)
                                Try
                                    sFieldValue = oTextBox.Text

                                    Select Case hshFieldType(oCheck.Text)
                                        Case OleDb.OleDbType.Char, OleDb.OleDbType.WChar, OleDb.OleDbType.DBTimeStamp
                                            ' For character and timestamp columns, the nFieldSize
                                            ' left by this call caps how much text is kept.
                                            GetFieldTypeAndSize(sTableName, oCheck.Text, nFieldType, nFieldSize)

                                            ' Values are truncated to the column size. With a size
                                            ' of 5, "abcdefg" becomes "abcde". A value of exactly
                                            ' 5 characters comes out unchanged.
                                            If sFieldValue.Length >= nFieldSize Then
                                                sFieldValue = sFieldValue.Substring(0, nFieldSize)
                                            End If
                                            ' Each parameter is named after the current parameter
                                            ' count (@p0, @p1, ...). This keeps the names unique
                                            ' and in the same order as their placeholders in the
                                            ' VALUES list.
                                            Dim sParamName As String = "@p" & oCommand.Parameters.Count.ToString
                                            oCommand.Parameters.Add(New SqlParameter(sParamName, sFieldValue))
                                            sFieldValues = sFieldValues + sParamName + ","
                                        Case Else
                                            Dim sParamName As String = "@p" & oCommand.Parameters.Count.ToString
                                            oCommand.Parameters.Add(New SqlParameter(sParamName, oTextBox.Text))
                                            sFieldValues = sFieldValues + sParamName + ","
                                    End Select

                                Catch ex As Exception
                                    ' An exception whose message is the null-reference text is
                                    ' ignored silently. Any other exception shows an alert, and
                                    ' the loop goes on to the next field.
                                    If ex.Message <> "Object reference not set to an instance of an object." Then
                                        Response.Write("<script>alert('(3) UNKNOWN ERROR!')</script>")
                                    End If

                                End Try

                            End If
                        End If
                    Next i

                    ' Each append leaves a trailing comma, so one is cut from each list. This
                    ' needs at least one field to have been appended.
                    sFieldList = sFieldList.Remove(sFieldList.Length - 1, 1)
                    sFieldValues = sFieldValues.Remove(sFieldValues.Length - 1, 1)
                    ' The statement comes out like INSERT [Orders] ([Name],[Active]) VALUES
                    ' (@p0,1): text goes in as parameters, while bit values are inlined.
                    sSQL = "INSERT [" + sTableName + "] (" + sFieldList + ") VALUES (" + sFieldValues + ")"

                    oCommand.CommandText = sSQL
                    oCommand.Connection = oConnect
                    oConnect.Open()
                    Try
                        ' The loop counter i is reused to hold the affected-row count. The grid
                        ' view below is restored only when it equals 1.
                        i = oCommand.ExecuteNonQuery
                    Catch ex As Exception
                        ' Error.dat is overwritten on each failure with the SQL and the message.
                        ' Backslashes in the path are doubled so the path survives inside the
                        ' JavaScript string literal of the alert.
                        sFileName = Server.MapPath("Error.dat")
                        oStreamWriter = File.CreateText(sFileName)
                        oStreamWriter.WriteLine(sSQL)
                        oStreamWriter.WriteLine(ex.Message)
                        oStreamWriter.Close()
                        sFileName = sFileName.Replace("\", "\\")
                        Response.Write("<script>alert('(12) ERROR: Adding Record! Please send the file " + Chr(34) + sFileName + Chr(34) + " for analysis!')</script>")
                    End Try

                    ' After one row is inserted, the entry placeholder is hidden, the grid and its
                    ' navigation are shown again, the labels move back to their grid positions,
                    ' and the caption returns to the first stage.
                    If i = 1 Then
                        PlaceHolder1.Visible = False
                        DataGrid1.Visible = True
                        btnFirstRec.Visible = True
                        btnPrevRec.Visible = True
                        btnNextRec.Visible = True
                        btnLastRec.Visible = True
                        btnSetup.Visible = True
                        btnCancel2.Visible = False
                        lblNumRecs.Style.Add("LEFT", "10px")
                        lblNumRecs.Style.Add("TOP", "0px")
                        lblMode.Style.Add("LEFT", "150px")
                        lblMode.Style.Add("TOP", "0px")
                        btnAddNew.Style.Add("LEFT", "70px")
                        btnAddNew.Style.Add("TOP", "24px")
                        ' The record count is restored from the session before BindDataGrid runs.
                        lRecCount = CType(Session("lRecCount"), Long)
                        BindDataGrid()
                        btnAddNew.Text = "New Record"
                    End If
                    oConnect.Close()

                    ' Operation is cleared whether or not the insert succeeded.
                    Session("Operation") = Nothing

                ' Lookup mode inserts into the base table in two passes. The first pass takes each
                ' field chosen from another table and finds the primary key of the row that
                ' matches the value picked in its drop-down. The second pass builds the column and
                ' value lists: plain fields come from their controls, and linked columns receive
                ' the keys found in the first pass.
                Case "LOOKUP_MODE" '-----LOOKUP MODE : ADD CODE
                    Dim sKey As String
                    Dim sValue As String
                    Dim oDrp As DropDownList
                    Dim sConnectionString As String
                    Dim sLookupTable As String
                    Dim oInsertCommand As New SqlCommand

                    '---------------SERVER SETUP
                    sConnectionString = CType(Session("ConnectString"), String)
                    oConnect = New SqlConnection(sConnectionString)
                    '---------------LINK TABLE PRIMARY KEY HASHTABLE
                    Dim hshList As Hashtable
                    Dim dtSchema As DataTable
                    Dim sPrimaryKey As Object
                    ' hshList maps a bracketed lookup table name, such as "[Customers]", to the
                    ' key value found for it.
                    hshList = New Hashtable

                    '---------------FOR EACH DROPDOWN IN PAGE DO
                    For i = 0 To drpSelectedFields2.Items.Count - 1

                        '---------------FILTER OUT ALL BUT TABLES STRING IN SQL
                        If Not drpSelectedFields2.Items(i).Text.StartsWith("[" & Session("BaseTable")) Then
                            ' Items whose text does not start with the base table name belong to
                            ' lookup tables. Their drop-down shares the item's index N.
                            oDrp = CType(Me.Page.FindControl("objBox" & i.ToString), DropDownList)

                            '---------------GET TABLE NAME FROM VALUE STRING
                            sLookupTable = drpSelectedFields2.Items(i).Value.Substring(0, drpSelectedFields2.Items(i).Value.IndexOf("]") + 1)

                            '---------------GET RELATED FIELD NAME FROM VALUE STRING
                            sFieldName = drpSelectedFields2.Items(i).Value.Substring(drpSelectedFields2.Items(i).Value.IndexOf("]") + 2)

                            ' cn is an OLE DB connection, opened with the second connect string
                            ' only to read primary-key schema. The restrictions are catalog
                            ' sDatabase, schema "dbo" and the table name without brackets. Column
                            ' 3 of that schema row set is COLUMN_NAME, and only the first key
                            ' column is used.
                            cn.ConnectionString = CType(Session("ConnectString2"), String)
                            cn.Open()
                            dtSchema = cn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Primary_Keys, New Object() {sDatabase, "dbo", sLookupTable.Trim("["c, "]"c)})
                            '---------------GRAB THE PRIMARY KEY
                            If dtSchema.Rows.Count > 0 Then
                                '--------GET PRIMARY KEY OF RELATED FIELD NAME ON OTHER TABLE
                                sPrimaryKey = dtSchema.Rows(0).Item(3).ToString
                                sValue = oDrp.Items(oDrp.SelectedIndex).Text
                                ' The first assignment is overwritten; the selected value, with
                                ' single quotes doubled, is what gets matched.
                                sValue = oDrp.SelectedValue.Replace("'", "''")

                                '---------------RETRIEVE VALUE
                                sSQL = "SELECT [" & sPrimaryKey & "] FROM " & sLookupTable & " WHERE " & sFieldName & "='" & sValue & "'"
                                oCommand = New SqlCommand(sSQL, oConnect)
                                oCommand.CommandType = CommandType.Text
                                oConnect.Open()
                                Dim myReader As SqlDataReader
                                myReader = oCommand.ExecuteReader()
                                ' Only the first row returned is read, and its first column
                                ' becomes the key stored for that table.
                                myReader.Read()
                                hshList(sLookupTable) = myReader.Item(0)
                                oConnect.Close()
                            Else
                                Response.Write("<script>alert('(6) ERROR: Lookup table does not have a primary key!')</script>")
                            End If
                            cn.Close()
                        End If
                    Next i

                    ' The second pass walks the same indices, so objLabelN and objBoxN line up
                    ' with item N of drpSelectedFields2.
                    For i = 0 To drpSelectedFields2.Items.Count - 1

                        '---------------GET FIELD NAME
                        oLabel = CType(Me.Page.FindControl("objLabel" & i.ToString), Label)

                        ' A value without "] ON [" is a plain field. A value in the join form
                        ' written by btnLink is a link column, which is filled from hshList.
                        If drpSelectedFields2.Items(i).Value.IndexOf("] ON [") = -1 Then

                            Select Case hshFieldType(oLabel.Text)
                                Case OleDb.OleDbType.Boolean
                                    Try

                                        oCheckBox = CType(Me.Page.FindControl("objBox" & i.ToString), CheckBox)
                                        sFieldValue = oCheckBox.Text.Replace("'", "''")

                                        sFieldList = sFieldList + "[" + oLabel.Text + "],"
                                        ' Bit values go into the SQL as a literal 1 or 0 taken
                                        ' from Checked; the checkbox text plays no part.
                                        sFieldValues = sFieldValues + CStr(Convert.ToDecimal(oCheckBox.Checked)) + ","
                                    Catch ex As Exception
                                        If ex.Message <> "Object reference not set to an instance of an object." Then
                                            Response.Write("<script>alert('(1) UNKNOWN ERROR!')</script>")
                                        End If
                                    End Try

                                Case Else
                                    Try

                                        oTextBox = CType(Me.Page.FindControl("objBox" & i.ToString), TextBox)
                                        ' An empty text box leaves its column out of the INSERT
                                        ' altogether.
                                        If oTextBox.Text <> "" Then
                                            sFieldValue = oTextBox.Text
                                            sFieldList = sFieldList + "[" + oLabel.Text + "],"

                                            Select Case hshFieldType(oLabel.Text)
                                                Case OleDb.OleDbType.Char, OleDb.OleDbType.WChar, OleDb.OleDbType.DBTimeStamp
                                                    ' The size limit for lookup inserts is always read
                                                    ' from the base table.
                                                    GetFieldTypeAndSize(CType(Session("BaseTable"), String), oLabel.Text, nFieldType, nFieldSize)

                                                    If sFieldValue.Length >= nFieldSize Then
                                                        sFieldValue = sFieldValue.Substring(0, nFieldSize)
                                                    End If

                                                    Dim sParamName As String = "@p" & oInsertCommand.Parameters.Count.ToString
                                                    oInsertCommand.Parameters.Add(New SqlParameter(sParamName, sFieldValue))
                                                    sFieldValues = sFieldValues + sParamName + ","

                                                    '--DATE CHECKING
                                                    If hshFieldType(oLabel.Text) = OleDb.OleDbType.DBTimeStamp Then

                                                        Try
                                                            ' The parameter has already been added, but an
                                                            ' unparsable date (parsed by CDate under the current
                                                            ' culture) alerts and leaves the sub, so nothing is
                                                            ' inserted.
                                                            Dim dtex As Date = CDate(sFieldValue)

                                                        Catch ex As Exception
                                                            Response.Write("<script>alert('(5) ERROR: Invalid " + Chr(34) + oLabel.Text + Chr(34) + "!')</script>")
                                                            Exit Sub

                                                        End Try
                                                    End If

                                                Case Else
                                                    Dim sParamName As String = "@p" & oInsertCommand.Parameters.Count.ToString
                                                    oInsertCommand.Parameters.Add(New SqlParameter(sParamName, oTextBox.Text))
                                                    sFieldValues = sFieldValues + sParamName + ","
                                            End Select

                                        End If

                                    Catch ex As Exception
                                        If ex.Message <> "Object reference not set to an instance of an object." Then
                                            sFileName = Server.MapPath("Error.dat")
                                            oStreamWriter = File.CreateText(sFileName)
                                            ' This log writes the lookup query in lblSQL, not the
                                            ' INSERT being built.
                                            oStreamWriter.WriteLine(lblSQL.Text)
                                            oStreamWriter.WriteLine(ex.Message)
                                            oStreamWriter.Close()
                                            sFileName = sFileName.Replace("\", "\\")

                                            Response.Write("<script>alert('(15) ERROR: Problem with SQL execution. Please send the file " + Chr(34) + sFileName + Chr(34) + " for analysis!')</script>")
                                        End If

                                    End Try
                            End Select

                        Else
                            ' The link value is split apart. For example, "[Customers] ON
                            ' [Orders].[CustID]=[Customers].[ID]" gives "[Customers]" as the part
                            ' before " ON ". The part between " ON " and "=" is
                            ' "[Orders].[CustID]", and cutting at its dot leaves the base column
                            ' "[CustID]". Stripping the brackets gives "CustID", which is the key
                            ' used in the type table.
                            For Each sKey In hshList.Keys

                                Dim sTableField As String
                                Dim nOnIndex As Integer
                                Dim nEqualsIndex As Integer
                                Dim sLinkValue As String
                                Dim sLinkColumn As String

                                nOnIndex = drpSelectedFields2.Items(i).Value.IndexOf(" ON ")
                                nEqualsIndex = drpSelectedFields2.Items(i).Value.IndexOf("=")

                                sTableField = drpSelectedFields2.Items(i).Value.Substring(0, drpSelectedFields2.Items(i).Value.IndexOf(" ON "))

                                sLookupTable = drpSelectedFields2.Items(i).Value.Substring(nOnIndex + 4, nEqualsIndex - nOnIndex - 4)
                                sLookupTable = sLookupTable.Substring(sLookupTable.IndexOf(".") + 1)

                                sLinkColumn = sLookupTable.Substring(sLookupTable.IndexOf(".") + 1)
                                sLinkColumn = sLinkColumn.Remove(0, 1)
                                sLinkColumn = sLinkColumn.Remove(sLinkColumn.Length - 1, 1)

                                ' Only the key that was resolved for this link's table supplies
                                ' its value. Other entries are passed over.
                                If sKey = sTableField Then
                                    sFieldList = sFieldList + sLookupTable + ","
                                    sLinkValue = hshList(sKey)

                                    ' For WChar columns, the key is inlined as a quoted literal
                                    ' with its single quotes doubled. Any other type is passed as
                                    ' a parameter, which keeps the key's original .NET type.
                                    Select Case hshFieldType(sLinkColumn)
                                        Case OleDb.OleDbType.WChar
                                            sLinkValue = sLinkValue.Replace("'", "''")
                                            sFieldValues = sFieldValues + "'" + sLinkValue + "',"

                                        Case Else
                                            Dim sParamName As String = "@p" & oInsertCommand.Parameters.Count.ToString
                                            oInsertCommand.Parameters.Add(New SqlParameter(sParamName, hshList(sKey)))
                                            sFieldValues = sFieldValues + sParamName + ","

                                    End Select

                                End If

                            Next

                        End If
                    Next

                    ' If no column was collected, the user is alerted and the method stops before
                    ' any SQL is built.
                    If sFieldList = Nothing Then
                        Response.Write("<script>alert('(8) ERROR: Nothing to add!')</script>")
                        Exit Sub
                    End If

                    sFieldList = sFieldList.Remove(sFieldList.Length - 1, 1)
                    sFieldValues = sFieldValues.Remove(sFieldValues.Length - 1, 1)
                    ' The statement comes out like INSERT [Orders] ([Notes],[CustID]) VALUES
                    ' (@p0,@p1).
                    sSQL = "INSERT [" & Session("BaseTable") & "] (" & sFieldList & ") VALUES (" & sFieldValues & ")"

                    oInsertCommand.CommandText = sSQL
                    oInsertCommand.Connection = oConnect
                    oConnect.Open()

                    Try
                        i = oInsertCommand.ExecuteNonQuery
                        ' Response.Redirect ends the request by throwing ThreadAbortException. The
                        ' next Catch swallows it, so a successful insert is not logged as an
                        ' error, and Finally still runs.
                        Response.Redirect("Main.aspx")

                    Catch eAbort As System.Threading.ThreadAbortException
                        '---------------REDIRECT ENDS THE RESPONSE

                    Catch ex As Exception
                        sFileName = Server.MapPath("Error.dat")
                        oStreamWriter = File.CreateText(sFileName)
                        oStreamWriter.WriteLine(sSQL)
                        oStreamWriter.WriteLine(ex.Message)
                        oStreamWriter.Close()
                        sFileName = sFileName.Replace("\", "\\")
                        Response.Write("<script>alert('(9) ERROR: Updating Record! Please send the file " + Chr(34) + sFileName + Chr(34) + " for analysis!')</script>")

                    Finally
                        ' The connection is closed and the operation cleared on every outcome,
                        ' including the redirect.
                        oConnect.Close()
                        Session("Operation") = Nothing
                    End Try

            End Select

        End If

    End Sub


    ''' <summary>
    ''' The grid page is kept in the session so Main.aspx can reopen the grid on the same page.
    ''' </summary>
    Private Sub btnGrid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGrid.Click

        Session("CurrentPageIndex") = DataGrid1.CurrentPageIndex
        Response.Redirect("Main.aspx")

    End Sub


    ''' <summary>
    ''' Stores the connection details both in page fields and in the session, then reloads the table
    ''' list. With no tables it stops. Otherwise it selects the first table, copies all of that
    ''' table's columns into the selected-field list, saves the settings and reloads. The Items(0)
    ''' calls need GetFields to have filled drpColumns and drpSortField with at least one entry
    ''' each.
    ''' </summary>
    Private Sub btnChangeDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeDB.Click

        sServerName = txtServerName.Text
        sDatabase = txtDatabase.Text
        sUserName = txtUserName.Text
        sPassword = txtPassword.Text
        Session("ServerName") = sServerName
        Session("UserName") = sUserName
        Session("Password") = sPassword
        Session("Database") = sDatabase

        GetTables()
        If drpTables.Items.Count = 0 Then Exit Sub
        GetFields(drpTables.Items(0).ToString)

        ' The default query returns every row of the first table.
        sSQL = "SELECT * FROM [" + drpTables.Items(0).ToString + "]"

        drpTables.SelectedValue = drpTables.Items(0).ToString
        drpColumns.SelectedValue = drpColumns.Items(0).ToString
        drpOperator.SelectedIndex = 0
        drpSortField.SelectedValue = drpSortField.Items(0).ToString

        drpSelectedFields.Items.Clear()

        For i As Integer = 0 To drpColumns.Items.Count - 1
            drpSelectedFields.Items.Add(drpColumns.Items(i).ToString)
        Next

        drpSelectedFields.SelectedValue = drpSelectedFields.Items(0).ToString
        Save_Settings()
        Response.Redirect("Main.aspx")

    End Sub


    Private Sub btnSQLMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSQLMode.Click

        ' Lookup mode is refused unless the edition string matches or Session("Trial") is true. An
        ' unset Trial value compares equal to False.
        If sEdition <> "Professional Edition" And Session("Trial") = False Then
            Response.Write("<script>alert('Sorry! Look-up mode is only available in the Professional Edition!')</script>")
            Exit Sub

        End If
        Dim MySetup As New FILE_IO

        ' The new mode is passed to FILE_IO's SWITCHMODE as well as to the session.
        MySetup.SWITCHMODE = "LOOKUP_MODE"
        Session("Mode") = "LOOKUP_MODE"
        ToggleSetup()
        lblMode.Text = "Look-Up Mode (" + txtLookupList.Text + ")"

    End Sub


    ''' <summary>
    ''' Switches back to table mode. ToggleSetup and ShowConfig run first. The setup controls are
    ''' then filled from the table-mode fields sTableName, sFieldName, nOperator, sCriteria and
    ''' sSortField. ReloadTable asks for the table to be loaded again.
    ''' </summary>
    Private Sub btnTableMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTableMode.Click

        Dim MySetup As New FILE_IO

        MySetup.SWITCHMODE = "TABLE_MODE"
        Session("Mode") = "TABLE_MODE"
        ToggleSetup()
        ShowConfig()
        Session("CriteriaS") = sCriteriaS

        GetTables()
        GetFields(sTableName)

        drpTables.SelectedValue = sTableName
        drpColumns.SelectedValue = sFieldName
        drpOperator.SelectedIndex = nOperator
        txtCriteria.Text = sCriteria
        drpSortField.SelectedValue = sSortField
        Session("ReloadTable") = "True"

        lblMode.Text = "Table Mode [" + drpTables.SelectedValue + "]"

    End Sub

    Private Sub drpLinkTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles drpLinkTables.SelectedIndexChanged

        ' drpLinkTables' index is used to pick from drpBaseTables, so both lists must hold the
        ' same tables in the same order. The second argument is 1 here and 0 in drpBaseTables'
        ' handler.
        GetTableFields(drpBaseTables.Items(drpLinkTables.SelectedIndex).ToString, 1)

    End Sub


    ''' <summary>
    ''' Rewrites the value of the selected field into the join form that btnAddNew and
    ''' drpSelectedFields2_SelectedIndexChanged parse. For example, with the text
    ''' "[Orders].[CustID]", link table Customers and link field ID, the value becomes "[Customers]
    ''' ON [Orders].[CustID]=[Customers].[ID]".
    ''' </summary>
    Private Sub btnLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLink.Click

        Dim sTo As String
        Dim sFrom As String
        Dim oItem As ListItem
        sTo = Session("BaseTable")
        sFrom = drpLinkTables.SelectedItem.Text
        oItem = drpSelectedFields2.Items(drpSelectedFields2.SelectedIndex)
        oItem.Value = "[" + sFrom + "] ON " + drpSelectedFields2.Items(drpSelectedFields2.SelectedIndex).Text + "=[" + sFrom + "].[" + drpLinkFields.SelectedValue + "]"

    End Sub


    ''' <summary>
    ''' Saves the current lookup definition under the name in txtLookupList. It returns False,
    ''' without writing anything, when the name is empty. Otherwise it adds the name to the lookup
    ''' list if it is new, selects it, and rewrites the list file. It then writes a .sql file and a
    ''' .txt file, and the order of their lines is their layout.
    ''' </summary>
    Private Function SaveSQL() As Boolean

        Dim i As Integer
        Dim sSQL1 As String
        Dim n As Integer
        n = lblSQL.Text.IndexOf("ORDER BY")
        ' Any ORDER BY clause is cut off, along with the character just before it. For example,
        ' "SELECT * FROM [T] ORDER BY [x]" becomes "SELECT * FROM [T]". A match at position 0 is
        ' not treated as a clause.
        If n > 0 Then
            sSQL1 = lblSQL.Text.Substring(0, n - 1)
        Else
            sSQL1 = lblSQL.Text
        End If
        If txtLookupList.Text = "" Then
            Response.Write("<script>alert('Please specfify look-up file name!')</script>")
            Return False
        End If
        Dim colLookup As ListItem = drpLookupList.Items.FindByText(txtLookupList.Text)
        If colLookup Is Nothing Then
            drpLookupList.Items.Add(txtLookupList.Text)
        End If
        drpLookupList.ClearSelection()
        drpLookupList.Items.FindByText(txtLookupList.Text).Selected = True
        SaveLookUpFiles()

        Dim oStreamWriter As StreamWriter
        Dim sFile As String
        sFile = MapLookupFile(txtLookupList.Text + ".sql")
        oStreamWriter = File.CreateText(sFile)
        oStreamWriter.WriteLine(lblSQL.Text)
        oStreamWriter.WriteLine(sSQL1)
        Session("SQL2") = sSQL1
        ' The key name held in the session is wrapped as "[Base].[Key]", the form that btnAddNew
        ' and ExecuteSQL parse.
        Session("PrimaryKeyName") = "[" & Session("BaseTable") & "].[" & Session("PrimaryKeyName") & "]"
        oStreamWriter.WriteLine(Session("PrimaryKeyName"))
        ' The .sql file holds the full query, the query without ORDER BY, the key name, the field
        ' count, and then one "text,value" line per field.
        oStreamWriter.WriteLine(drpSelectedFields2.Items.Count)

        For i = 0 To drpSelectedFields2.Items.Count - 1
            oStreamWriter.WriteLine(drpSelectedFields2.Items(i).Text + "," + drpSelectedFields2.Items(i).Value)
        Next i
        oStreamWriter.Close()

        ' The .txt file repeats the field lines after their count, then adds the criteria,
        ' operator, sort and go-to-last settings in a fixed order.
        oStreamWriter = File.CreateText(MapLookupFile(txtLookupList.Text + ".txt"))
        oStreamWriter.WriteLine(drpSelectedFields2.Items.Count)

        For i = 0 To drpSelectedFields2.Items.Count - 1
            oStreamWriter.WriteLine(drpSelectedFields2.Items(i).Text + "," + drpSelectedFields2.Items(i).Value)
        Next i

        oStreamWriter.WriteLine(chkCriteria.Checked)
        oStreamWriter.WriteLine(drpCriteria.SelectedValue)
        oStreamWriter.WriteLine(drpOperator2.SelectedIndex)
        oStreamWriter.WriteLine(txtCriteria2.Text)
        oStreamWriter.WriteLine(chkSortField.Checked)
        oStreamWriter.WriteLine(drpSortField2.SelectedValue)
        oStreamWriter.WriteLine(txtCriteriaBox.Text)
        oStreamWriter.WriteLine(chkGoToLast.Checked)
        oStreamWriter.Close()

        Return True

    End Function


End Class
