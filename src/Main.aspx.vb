' Lets a user choose table columns into a selection list, shows records in a grid, and edits one
' field of one record. The first grid's data-bound handler reformats each data cell by its column
' type and wires client-side click handlers that pass the row's primary key to a script function
' setId and ask for confirmation before delete. The second grid lists the fields of a single
' record, and its edit command reads that field's current value with a parameterized query, then
' swaps the grid for a textbox or checkbox with update and cancel buttons. State passes between
' requests through Session keys such as Mode, Table, PrimaryKeyName, Rec_ID, ConnectString,
' hshFieldType, hshFieldSize and hshRetCol. Dynamic text placed into generated script goes through
' JsStringEncode.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Microsoft.VisualBasic

Partial Public Class WebForm1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Filled from Session("Table") in the edit command just before the single-column SELECT is
    ''' built; it holds nothing across requests on its own.
    ''' </summary>
    Private sTableName As String
    ''' <summary>
    ''' Loaded from Session("CriteriaS") in the page-size handler so that Save_Settings sees it.
    ''' </summary>
    Private sCriteriaS As String

    ''' <summary>
    ''' Holds query text: the single-column SELECT in the edit command, or Session("SQL") reloaded
    ''' before Save_Settings.
    ''' </summary>
    Private sSQL As String

    ''' <summary>
    ''' Offset of the primary key among the grid's data cells; its cell is 2 + this value, because
    ''' cells 0 and 1 hold the edit and delete controls.
    ''' </summary>
    Private nPrimaryKeyOrdinal As Integer

    ''' <summary>
    ''' drpColumns lists all table columns, and drpSelectedFields holds the chosen ones. In table
    ''' mode the order of drpSelectedFields decides which column each grid cell is treated as.
    ''' </summary>
    Protected WithEvents drpColumns As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drpSelectedFields As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' One row per field of a single record; the row's ItemIndex is the key into the session table
    ''' hshRetCol that gives the field's column name.
    ''' </summary>
    Protected WithEvents Datagrid2 As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' These controls are shown in place of Datagrid2 once an edit begins; which of textbox or
    ''' checkbox appears depends on the field type.
    ''' </summary>
    Protected WithEvents txtFieldValue As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents btnGrid As System.Web.UI.WebControls.Button
    Protected WithEvents chkValue As System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Runs once per grid item. Data rows are reformatted and given click handlers according to
    ''' Session("Mode"), and other items only have wrapping turned off. Any exception is reported as
    ''' a browser alert, and the rest of that item is left as it was.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        Try

            Dim btn As System.Web.UI.WebControls.LinkButton
            Dim oCurrentCell As TableCell

            Dim j As Integer
            Dim i As Integer = 0

            Dim sType As String
            Dim sName As String

            Dim int16FieldVal As Int16
            Dim int32FieldVal As Int32
            Dim int64FieldVal As Int64
            Dim singleFieldVal As Single
            Dim doubleFieldVal As Double
            Dim decimalFieldVal As Decimal
            Dim boolFieldVal As Boolean
            Dim byteFieldVal As Byte
            Dim uint16FieldVal As System.UInt16
            Dim dateFieldVal As System.DateTime

            'if item is a row or altrow in the grid 
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                ' A mode other than the two cases below leaves data rows untouched.
                Select Case Session("Mode")

                    Case "TABLE_MODE"

                        'remember that cell 0 and 1 are buttons
                        For j = 2 To (drpSelectedFields.Items.Count + 1)

                            'Skip selected fields of binary, sql_variant or uniqueidentifier type
                            If Not (i > drpSelectedFields.Items.Count - 1) Then
                                ' i walks drpSelectedFields while j walks cells, and skipped
                                ' binary, variant and GUID fields advance i but not j, so such
                                ' fields are treated as having no cell. Example: with A (integer),
                                ' B (binary), C (integer), cell 2 maps to A; for cell 3, i=1 is
                                ' binary, so i becomes 2 and cell 3 maps to C. If only skipped
                                ' fields remain, the row ends.
                                While hshFieldType(drpSelectedFields.Items(i).Text) = OleDbType.Binary Or hshFieldType(drpSelectedFields.Items(i).Text) = OleDbType.Variant Or hshFieldType(drpSelectedFields.Items(i).Text) = OleDbType.Guid
                                    i += 1
                                    If i >= drpSelectedFields.Items.Count Then
                                        Exit For
                                    End If

                                End While
                            Else
                                ' Running out of selected fields ends the row even if cells
                                ' remain.
                                Exit For
                            End If

                            ' Only the listed types are reformatted; strings and other types keep
                            ' their rendered text.
                            Select Case hshFieldType(drpSelectedFields.Items(i).Text)

                                Case OleDbType.SmallInt

                                    ' A grid cell holding &nbsp; has no value. Converting it would
                                    ' throw, so it is left unchanged.
                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        ' Non-empty cell text must parse as the target type; a
                                        ' parse failure jumps to the Catch, which alerts and
                                        ' abandons the remaining cells of this row.
                                        int16FieldVal = Convert.ToInt16(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = int16FieldVal.ToString("d")
                                    End If

                                Case OleDbType.Integer

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        int32FieldVal = Convert.ToInt32(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = int32FieldVal.ToString("d")
                                    End If

                                Case OleDbType.Double

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        doubleFieldVal = Convert.ToDouble(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = doubleFieldVal.ToString
                                    End If

                                Case OleDbType.Currency

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        decimalFieldVal = Convert.ToDecimal(e.Item.Cells(j).Text)
                                        ' The "c" format uses the current culture, so 12.5 renders
                                        ' as "$12.50" under en-US.
                                        e.Item.Cells(j).Text = decimalFieldVal.ToString("c")
                                    End If

                                Case OleDbType.Boolean

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        boolFieldVal = Convert.ToBoolean(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = boolFieldVal.ToString
                                    End If

                                Case OleDbType.UnsignedTinyInt

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        ' An unsigned tiny integer (0 to 255) fits in UInt16, and
                                        ' "d" prints it without decimals.
                                        uint16FieldVal = Convert.ToUInt16(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = uint16FieldVal.ToString("d")
                                    End If

                                Case OleDbType.BigInt

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        int64FieldVal = Convert.ToInt64(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = int64FieldVal.ToString("d")
                                    End If

                                Case OleDbType.DBTimeStamp

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        dateFieldVal = Convert.ToDateTime(e.Item.Cells(j).Text)
                                        ' The "d" format keeps only the short date, dropping the
                                        ' time of day.
                                        e.Item.Cells(j).Text = dateFieldVal.ToString("d")
                                    End If

                            End Select

                            e.Item.Cells(j).Wrap = False

                            'set onclick property of the edit and delete cells when the field is the primary key
                            If drpSelectedFields.Items(i).Text = Session("PrimaryKeyName") Then

                                'Cell 0 and 1 : Edit and Delete
                                'primary key value can be found in cell (2+nPrimaryKeyOrdinal)
                                e.Item.Cells(0).Attributes.Add("onclick", "setId(" & "'" & JsStringEncode(e.Item.Cells(2 + nPrimaryKeyOrdinal).Text) & "');")
                                ' Both onclick handlers are added only on the iteration that
                                ' reaches the primary-key field, so if the key is not among the
                                ' selected fields, neither cell calls setId.
                                e.Item.Cells(1).Attributes.Add("onclick", "setId(" & "'" & JsStringEncode(e.Item.Cells(2 + nPrimaryKeyOrdinal).Text) & "');")

                            End If

                            ' Keeps i in step with j for the next cell.
                            i += 1

                        Next

                        'Add the name of the record you're trying to delete to the confirm box for the delete button
                        oCurrentCell = e.Item.Cells(0)
                        ' The first control in cell 0 must be a LinkButton; anything else makes
                        ' CType throw and the Catch alert.
                        btn = CType(oCurrentCell.Controls(0), System.Web.UI.WebControls.LinkButton)

                        ' Cell 3 is the second data cell and serves as the record's display name.
                        ' Apostrophes are stripped before encoding, so they never appear in the
                        ' confirm text.
                        sName = e.Item.Cells(3).Text
                        sName = sName.Replace("'", "")

                        'Delete button
                        btn.Attributes.Add("onclick", "return confirm('Are you Sure you want to delete " & Chr(34) & JsStringEncode(sName) & Chr(34) & "?');")

                        'Show the column two cells after the primary key ordinal
                        e.Item.Cells((Session("PrimaryKeyOrdinal") + 2)).Visible = True

                    ' In lookup mode the key handlers are attached to every data row, with no
                    ' check for which field is the key.
                    Case "LOOKUP_MODE"

                        'setId is a javascript function
                        e.Item.Cells(0).Attributes.Add("onclick", "setId(" & "'" & JsStringEncode(e.Item.Cells(2 + nPrimaryKeyOrdinal).Text) & "');")
                        e.Item.Cells(1).Attributes.Add("onclick", "setId(" & "'" & JsStringEncode(e.Item.Cells(2 + nPrimaryKeyOrdinal).Text) & "');")

                        'Add the name of the record you're trying to delete to the confirm box for the delete button
                        oCurrentCell = e.Item.Cells(0)
                        ' Same LinkButton requirement on cell 0 as in table mode.
                        btn = CType(oCurrentCell.Controls(0), System.Web.UI.WebControls.LinkButton)

                        ' A look-up of one field has no cell 3; its confirm names that field.
                        sName = e.Item.Cells(Math.Min(3, e.Item.Cells.Count - 1)).Text
                        ' Math.Min above picks the last cell when there are fewer than four, for
                        ' example cell 2 when only one field is shown.
                        sName = sName.Replace("'", "")

                        ' confirm returns false on Cancel, and returning that from onclick stops
                        ' the postback.
                        btn.Attributes.Add("onclick", "return confirm('Are you Sure you want to delete " & Chr(34) & JsStringEncode(sName) & Chr(34) & "?');")

                        ' Here the type table is read with the integer j-2 as key and compared
                        ' with .NET type names such as "Int32". In this mode it therefore maps
                        ' column ordinals to type names, and there is one cell per entry.
                        For j = 2 To hshFieldType.Count + 1

                            e.Item.Cells(j).Wrap = False

                            ' A missing ordinal key returns Nothing, so ToString throws and the
                            ' Catch alerts.
                            sType = hshFieldType(j - 2).ToString()

                            'If int16 then convert to int16 and then into a string
                            'this is done to set decimals to 0 when rounded
                            'simply trying to convert from double to string still leaves decimals
                            Select Case sType

                                Case "Int16"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        int16FieldVal = Convert.ToInt16(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = int16FieldVal.ToString("d")
                                    End If

                                Case "Int32"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        int32FieldVal = Convert.ToInt32(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = int32FieldVal.ToString("d")
                                    End If

                                Case "Int64"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        int64FieldVal = Convert.ToInt64(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = int64FieldVal.ToString("d")
                                    End If

                                Case "Single"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        singleFieldVal = Convert.ToSingle(e.Item.Cells(j).Text)
                                        ' Single and Double are written back with their default
                                        ' ToString.
                                        e.Item.Cells(j).Text = singleFieldVal.ToString
                                    End If

                                Case "Double"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        doubleFieldVal = Convert.ToDouble(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = doubleFieldVal.ToString
                                    End If

                                Case "Decimal"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        decimalFieldVal = Convert.ToDecimal(e.Item.Cells(j).Text)
                                        ' Decimal columns get the same culture-dependent currency
                                        ' format as Currency in table mode.
                                        e.Item.Cells(j).Text = decimalFieldVal.ToString("c")
                                    End If

                                Case "Boolean"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        boolFieldVal = Convert.ToBoolean(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = boolFieldVal.ToString
                                    End If

                                Case "Byte"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        byteFieldVal = Convert.ToByte(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = byteFieldVal.ToString("d")
                                    End If

                                Case OleDbType.BigInt

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        int64FieldVal = Convert.ToInt64(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = int64FieldVal.ToString("d")
                                    End If

                                Case "DateTime"

                                    If e.Item.Cells(j).Text <> "&nbsp;" Then
                                        dateFieldVal = Convert.ToDateTime(e.Item.Cells(j).Text)
                                        e.Item.Cells(j).Text = dateFieldVal.ToString("d")
                                    End If

                                ' Strings are left exactly as rendered.
                                Case "String"

                            End Select

                        Next

                End Select

            Else

                ' Header, footer and other non-data items only have wrapping turned off, from cell
                ' 2 to the last cell.
                For j = 2 To ((e.Item.Cells.Count - 1))
                    e.Item.Cells(j).Wrap = False
                Next

            End If

        Catch ex As Exception
            ' The message is encoded so that quotes or angle brackets in it cannot end the alert
            ' string or the script block.
            Response.Write("<script>alert('ERROR! " & JsStringEncode(ex.Message) & "')</script>")
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Styles each data row of the field grid. Every row needs at least three cells, or the
    ''' indexing throws and a generic alert is written.
    ''' </summary>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles Datagrid2.ItemDataBound

        Try

            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                ' "hand" is a cursor value for older browsers, and it marks cell 0 as clickable.
                e.Item.Cells(0).Style("cursor") = "hand"
                e.Item.Cells(1).BackColor = Color.Coral
                e.Item.Cells(0).Wrap = False
                e.Item.Cells(1).Wrap = False
                e.Item.Cells(2).Wrap = False
            End If

        Catch ex As Exception
            Response.Write("<script>alert('(2) UNKNOWN ERROR!')</script>")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Starts editing one field of the current record. Binary, variant and GUID fields and the
    ''' primary-key column are refused with an alert. Otherwise the current value is read from the
    ''' database into the textbox or checkbox, and the edit controls replace the grid.
    ''' </summary>
    Public Sub Datagrid2_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)

        Dim sConnect As String

        Dim nFieldSize As Integer

        Dim oCmd As SqlCommand
        Dim dr As SqlDataReader

        Dim bIsDbNull As Boolean
        Dim hshRetCol As Hashtable
        Dim i As Integer
        Dim sPrimaryKeyName As String
        Dim sRecId As String

        Dim oCon As SqlConnection

        Dim oFieldType As Object
        Dim sFieldTypeName As String

        ' Both hashtables are restored from Session on every call, because the page object does
        ' not outlive the request.
        hshFieldType = CType(Session("hshFieldType"), Hashtable)
        hshRetCol = CType(Session("hshRetCol"), Hashtable)

        ' hshRetCol turns the clicked row index into a column name, and that name keys
        ' hshFieldType.
        If hshFieldType(hshRetCol(e.Item.ItemIndex)) = OleDbType.Binary Or hshFieldType(hshRetCol(e.Item.ItemIndex)) = OleDbType.Variant Or hshFieldType(hshRetCol(e.Item.ItemIndex)) = OleDbType.Guid Then

            oFieldType = hshFieldType(hshRetCol(e.Item.ItemIndex))

            If oFieldType = OleDbType.Variant Then

                sFieldTypeName = "sql_variant"

            ElseIf oFieldType = OleDbType.Guid Then

                sFieldTypeName = "unique_identifier"

            ElseIf oFieldType = OleDbType.Binary Then

                sFieldTypeName = "binary"

            End If

            ' The If above allows only these three types, so one of the branches always sets
            ' sFieldTypeName.
            Response.Write("<script>alert('Cannot Edit " & sFieldTypeName & " field type!')</script>")
            Exit Sub

        Else

            ' EditItemIndex is set before the primary-key check, so it stays set when that check
            ' exits early.
            Datagrid2.EditItemIndex = e.Item.ItemIndex

            sTableName = CStr(Session("Table"))
            sPrimaryKeyName = CStr(Session("PrimaryKeyName"))

            'Verify the table column that you've chosen to update is not the identity column
            If hshRetCol(e.Item.ItemIndex) = sPrimaryKeyName Then
                Response.Write("<script>alert('Cannot edit identity column!')</script>")
                Exit Sub
            End If

            'sRecId is the value of the identity column of the record you've chosen to edit
            sRecId = CStr(Session("Rec_ID"))

            ' Field sizes come from Session keyed by column name, like the types.
            hshFieldSize = CType(Session("hshFieldSize"), Hashtable)

            ' A blank size falls back to 10, while a non-numeric size makes CInt throw.
            If hshFieldSize(hshRetCol(e.Item.ItemIndex)) = "" Then
                nFieldSize = 10
            Else
                nFieldSize = CInt(hshFieldSize(hshRetCol(e.Item.ItemIndex)))
            End If

            ' The size is kept in Session for later requests.
            Session("FieldSize") = nFieldSize

            sConnect = CStr(Session("ConnectString"))

            oCon = New SqlConnection(sConnect)

            oCon.Open()

            ' Column and table names are bracketed and concatenated into the query, the
            ' primary-key name is concatenated bare, and the record id goes in as the parameter
            ' @RecId.
            sSQL = "SELECT [" & hshRetCol(e.Item.ItemIndex) & "] FROM [" & sTableName & "] WHERE " & sPrimaryKeyName & "=@RecId"

            oCmd = New SqlCommand(sSQL, oCon)
            oCmd.CommandType = CommandType.Text
            oCmd.Parameters.Add(New SqlParameter("@RecId", sRecId))

            dr = oCmd.ExecuteReader()

            ' Read returns False when no row matches, and HasRows below covers that case.
            dr.Read()

            'Name of field you're going to update
            Session("UpdatedField") = dr.GetName(0)

            ' OrElse skips IsDBNull when there is no row, so a missing record and a database null
            ' both give an empty textbox.
            bIsDbNull = Not dr.HasRows OrElse dr.IsDBNull(0)

            If bIsDbNull Then

                txtFieldValue.Text = ""

            Else

                hshFieldType = CType(Session("hshFieldType"), Hashtable)


                ' i is never assigned, so it is zero and names the single column selected above.
                Select Case hshFieldType(dr.GetName(i))

                    'Database table column is int16 so Text property of textbox set accordingly
                    Case OleDbType.SmallInt

                        txtFieldValue.Text = CStr((dr.GetValue(0)))

                    Case OleDbType.Integer

                        txtFieldValue.Text = CStr((dr.GetValue(0)))

                    Case OleDbType.Double

                        txtFieldValue.Text = CStr((dr.GetValue(0)))

                    Case OleDbType.Currency

                        txtFieldValue.Text = CStr((dr.GetValue(0)))

                    Case OleDbType.Boolean

                        ' The value goes through Decimal, so any nonzero value checks the box. The
                        ' textbox is not set for booleans.
                        chkValue.Checked = Convert.ToBoolean(Convert.ToDecimal(dr.GetValue(0)))

                    Case OleDbType.UnsignedTinyInt

                        txtFieldValue.Text = CStr((dr.GetValue(0)))

                    Case OleDbType.BigInt

                        txtFieldValue.Text = CStr((dr.GetValue(0)))

                    Case OleDbType.DBTimeStamp

                        txtFieldValue.Text = CStr((dr.GetValue(0)))

                    ' Any other type is shown as its CStr text.
                    Case Else

                        txtFieldValue.Text = CStr((dr.GetValue(0)))

                End Select

            End If

            ' Inline position styles place the buttons above the value editor at 50px.
            btnUpdate.Style.Add("TOP", "20px")
            btnUpdate.Style.Add("LEFT", "3px")

            btnCancel.Style.Add("TOP", "20px")
            btnCancel.Style.Add("LEFT", "70px")

            ' The reader is still open here, and i is still zero. Booleans show the checkbox and
            ' clear the textbox, while every other type shows the textbox.
            If hshFieldType(dr.GetName(i)) = OleDbType.Boolean Then

                chkValue.Style.Add("TOP", "50px")
                chkValue.Style.Add("LEFT", "3px")
                chkValue.Visible = True
                txtFieldValue.Visible = False
                txtFieldValue.Text = ""

            Else

                chkValue.Visible = False
                txtFieldValue.Style.Add("TOP", "50px")
                txtFieldValue.Style.Add("LEFT", "3px")
                txtFieldValue.Visible = True

            End If

            ' The connection is closed only when this point is reached without an exception.
            oCon.Close()

            ' The grid and btnGrid are hidden so that only the single-field editor, its buttons
            ' and the validator remain visible.
            Datagrid2.Visible = False
            btnGrid.Visible = False

            btnUpdate.Visible = True
            btnCancel.Visible = True
            CustomValidator1.Visible = True

        End If



    End Sub

    ''' <summary>
    ''' The duplicate check compares by text, but the new item is built from drpColumns' value, so
    ''' text and value must match for repeats to be caught.
    ''' </summary>
    Private Sub btnSelectField_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectField.Click

        Dim oLst As ListItem

        'Try to locate the selected field in the lists items collection
        oLst = drpSelectedFields.Items.FindByText(drpColumns.SelectedItem.Text)

        'If it doesn't exit then a nothing reference is returned else a listiem object reference
        'is returned.  Thus if the listitem is <> nothing then the item has already been selected
        'Else add the field to the drop down list of selected fields
        If oLst Is Nothing Then
            drpSelectedFields.Items.Add(drpColumns.SelectedValue)
        Else
            Response.Write("<script>alert('" & Chr(34) & JsStringEncode(drpColumns.SelectedItem.Text) & Chr(34) & " has already been selected!')</script>")
        End If

    End Sub

    ''' <summary>
    ''' The order of the remaining fields is kept, and table mode maps grid cells to fields by that
    ''' order.
    ''' </summary>
    Private Sub btnRemoveField_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveField.Click

        'Remove field from selected items list
        drpSelectedFields.Items.Remove(drpSelectedFields.SelectedItem)

    End Sub

    ''' <summary>
    ''' The list is cleared first, so the result is exactly drpColumns in its own order, with no
    ''' duplicates.
    ''' </summary>
    Private Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click

        'Empty selected items list
        drpSelectedFields.Items.Clear()

        Dim j As Integer

        'load selected item list with all table columns
        For j = 0 To (drpColumns.Items.Count - 1)
            drpSelectedFields.Items.Add(drpColumns.Items(j))
        Next

    End Sub

    ''' <summary>
    ''' This empties the selection, leaving no fields for table mode to map.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        'Empty selected fields box!
        drpSelectedFields.Items.Clear()

    End Sub

    ''' <summary>
    ''' The fields are loaded from Session before Save_Settings runs. Response.Redirect then ends
    ''' the current response and reloads the page.
    ''' </summary>
    Private Sub btnChangePageSize_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChangePageSize.Click

        sSQL = CStr(Session("SQL"))
        sCriteriaS = CStr(Session("CriteriaS"))

        Save_Settings()

        Response.Redirect("Main.aspx")


    End Sub

    ''' <summary>
    ''' Escapes text so it can sit inside a single- or double-quoted JavaScript string in an inline
    ''' script block; Nothing yields "". Example: O'Brien &lt;b&gt; becomes O\'Brien \x3cb\x3e.
    ''' </summary>
    Private Function JsStringEncode(ByVal s As String) As String

        If s Is Nothing Then
            Return ""
        End If

        Dim sb As New System.Text.StringBuilder
        Dim c As Char

        For Each c In s
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case Chr(34)
                    ' The double quote becomes a hex escape, so neither quote character can close
                    ' the literal. Hex escapes for <, > and & keep the sequence </script> out of
                    ' the output.
                    sb.Append("\x22")
                Case "<"c
                    sb.Append("\x3c")
                Case ">"c
                    sb.Append("\x3e")
                Case "&"c
                    sb.Append("\x26")
                Case Else
                    If AscW(c) < 32 Then
                        sb.Append("\u" & AscW(c).ToString("x4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next

        Return sb.ToString()

    End Function

End Class
