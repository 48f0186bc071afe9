Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class WebForm1
    Inherits System.Web.UI.Page

#Region "Functions and Subroutines"
    ''' <summary>
    ''' Builds the edit or add form for a lookup (joined) query. It walks drpSelectedFields2 and
    ''' puts a label plus one input into PlaceHolder1 for each entry. Column names come from the
    ''' reader by position DataCounter, not by iCount. "EditLookupRecord" filters Session("SQL2") to
    ''' the row whose key equals sRec_ID and shows its values. "AddNewLookupRecord" runs SQL2
    ''' unfiltered and uses only its column names. Inputs are named "objLabel"+iCount and
    ''' "objBox"+iCount, so their IDs follow the list position.
    ''' </summary>
    Private Sub GetLookupDetails(ByVal sRec_ID As String)

        '------------------------------------------------------------------
        'local variables
        '------------------------------------------------------------------
        Dim DataCounter As Integer
        ' Receive the type and size that GetFieldTypeAndSize reports for the column being built;
        ' the sizing rules below read them.
        Dim FieldSize, FieldType As Integer
        Dim iCount As Integer
        Dim objBox As TextBox
        Dim newCheckBox As CheckBox
        Dim objLabel As Label
        Dim rsData As SqlDataReader
        Dim objCommand As SqlCommand
        ' Session("ConnectString") is the SqlClient connection string; cn below uses the separate
        ' Session("ConnectString2").
        Dim sConnect As String = CType(Session("ConnectString"), String)

        Dim hLists As New Hashtable

        Dim tblName As String
        Dim lblName As String
        Dim myConnection As SqlConnection = New SqlConnection(sConnect)

        ' The key filter for edit mode is appended to the end of this saved SELECT, so the final
        ' statement is SQL2 followed by the filter clause.
        Dim mySQLCommand As String = CType(Session("SQL2"), String)
        objCommand = New SqlCommand(mySQLCommand, myConnection)
        myConnection.Open()
        ' cn is opened here and closed only in the cleanup after the outer Select, so every path
        ' through the method must reach that cleanup.
        cn.ConnectionString = Session("ConnectString2")
        cn.Open()


        Dim sPrimaryKey As String = CType(Session("PrimaryKeyName"), String)
        ' Expects the bracketed "[Table].[Column]" form, e.g. "[Orders].[OrderID]": IndexOf(".")
        ' is 8, Substring(10) gives "OrderID]" and the next line drops the trailing "]", leaving
        ' "OrderID".
        Dim sPrimaryKeyField As String = sPrimaryKey.Substring(sPrimaryKey.IndexOf(".") + 2)
        sPrimaryKeyField = sPrimaryKeyField.Remove(sPrimaryKeyField.Length - 1, 1)

        Select Case Session("Operation")
            Case "EditLookupRecord"

                'Store the primary key value in Session("Rec_ID" for lookup records
                Session("Rec_ID") = sRec_ID

                ' Both branches below append the same clause, because the key value is bound
                ' through @Rec_ID rather than written into the text whatever its type.
                GetFieldTypeAndSize(Session("BaseTable"), sPrimaryKeyField, FieldType, FieldSize)

                Select Case FieldType
                    Case OleDbType.Char, OleDbType.WChar, OleDbType.DBTimeStamp

                        If chkCriteria.Checked Then
                            ' When chkCriteria is checked the saved SQL already carries a WHERE
                            ' clause, so the key test joins it with AND; otherwise it opens the
                            ' WHERE.
                            mySQLCommand += " AND " & sPrimaryKey & "=@Rec_ID"
                        Else
                            mySQLCommand += " WHERE " & sPrimaryKey & "=@Rec_ID"
                        End If

                    Case Else

                        If chkCriteria.Checked Then
                            mySQLCommand += " AND " & sPrimaryKey & "=@Rec_ID"
                        Else
                            mySQLCommand += " WHERE " & sPrimaryKey & "=@Rec_ID"
                        End If

                End Select
                objCommand = New SqlCommand(mySQLCommand, myConnection)
                ' IIf turns a Nothing key into an empty string, so the parameter always carries a
                ' value when the command runs.
                objCommand.Parameters.Add(New SqlParameter("@Rec_ID", IIf(sRec_ID Is Nothing, String.Empty, sRec_ID)))

                ' This reader stays open on myConnection for the whole loop, which is why every
                ' dropdown list below is read through its own second connection.
                rsData = objCommand.ExecuteReader()

                Try
                    ' Only the first row is used; in edit mode the key filter is expected to match
                    ' a single row.
                    rsData.Read()

                    ' DataCounter advances only for entries that are not JOIN clauses, because
                    ' btnExecute_onclick leaves JOIN entries out of the select list and they have
                    ' no reader column.
                    For iCount = 0 To drpSelectedFields2.Items.Count - 1
                        ' Text has the form "[Table].[Column]": tblName is everything before the
                        ' first ".", e.g. "[Customers]", and lblName is the rest, e.g.
                        ' "[CustomerID]".
                        tblName = drpSelectedFields2.Items(iCount).Text.Substring(0, _
                            drpSelectedFields2.Items(iCount).Text.IndexOf("."))

                        lblName = _
                            drpSelectedFields2.Items(iCount).Text.Substring(drpSelectedFields2.Items(iCount).Text.IndexOf(".") + 1)

                        'Check if field is a Mapping Field - as the Value will contain "] ON ["
                        If drpSelectedFields2.Items(iCount).Value.IndexOf("] ON [") = -1 Then
                            objLabel = New Label
                            objLabel.Font.Italic = True
                            objLabel.Font.Bold = True
                            objLabel.Text = rsData.GetName(DataCounter)
                            GetFieldTypeAndSize(Session("BaseTable"), objLabel.Text, FieldType, FieldSize)

                            ' A column from a table other than the base table is shown as a
                            ' dropdown of every value of that column in its own table, sorted,
                            ' with the record's current value preselected.
                            If tblName <> "[" & Session("BaseTable") & "]" Then
                                Dim objDropDownBox As New DropDownList

                                objLabel.ID = "objLabel" & iCount.ToString
                                objDropDownBox.ID = "objBox" & iCount.ToString

                                Dim myConnection2 As SqlConnection = New SqlConnection(sConnect)
                                myConnection2.Open()

                                ' QuoteIdentifier strips one existing bracket pair before
                                ' re-bracketing, so "[Customers]" stays "[Customers]" instead of
                                ' becoming nested brackets.
                                Dim objListCommand As SqlCommand = New SqlCommand("SELECT " & QuoteIdentifier(lblName) & " FROM " & QuoteIdentifier(tblName) _
                                    & " ORDER BY " & QuoteIdentifier(lblName), myConnection2)
                                'Get DropdownList of all Keynumbers from FirstTable
                                objListCommand.CommandType = CommandType.Text

                                Dim rsList As SqlDataReader

                                rsList = objListCommand.ExecuteReader()

                                Do While rsList.Read()
                                    objDropDownBox.Items.Add(rsList(0))
                                Loop

                                PlaceHolder1.Controls.Add(objLabel)
                                PlaceHolder1.Controls.Add(New LiteralControl(": "))
                                PlaceHolder1.Controls.Add(objDropDownBox)
                                PlaceHolder1.Controls.Add(New LiteralControl("<br>"))

                                ' The list items were already copied into the dropdown, so the
                                ' reader and second connection can be closed after the controls
                                ' are added.
                                rsList.Close()
                                myConnection2.Close()

                                ' Matches on the displayed text; a DBNull value gives "" and,
                                ' without a match, nothing is marked selected.
                                Dim oSelected As ListItem = objDropDownBox.Items.FindByText(rsData.Item(DataCounter).ToString)
                                If Not oSelected Is Nothing Then oSelected.Selected = True
                            Else
                                ' Base-table column: a CheckBox for Boolean, otherwise a TextBox.
                                ' Only one of newCheckBox/objBox is created here; the other still
                                ' refers to the control from an earlier iteration.
                                If FieldType = OleDbType.Boolean Then
                                    newCheckBox = New CheckBox
                                    newCheckBox.ID = "objBox" & iCount.ToString
                                Else
                                    objBox = New TextBox
                                    objBox.ID = "objBox" & iCount.ToString
                                End If

                                objLabel.ID = "objLabel" & iCount.ToString

                                ' A null value leaves the text box empty and the check box
                                ' unchecked.
                                If rsData.IsDBNull(DataCounter) Then
                                    If FieldType <> OleDbType.Boolean Then
                                        objBox.Text = ""
                                    End If
                                Else
                                    ' Currency is shown with two decimals, e.g. 12.5 becomes
                                    ' "12.50", and DBTimeStamp uses the short date pattern
                                    ' "{0:d}". Variant, Guid and Binary get no text; all other
                                    ' types rely on implicit conversion to string.
                                    Select Case FieldType
                                        Case OleDbType.SmallInt
                                            objBox.Text = rsData.GetValue(DataCounter)
                                        Case OleDbType.Integer
                                            objBox.Text = rsData.GetValue(DataCounter)
                                        Case OleDbType.Double
                                            objBox.Text = rsData.GetValue(DataCounter)
                                        Case OleDbType.Currency
                                            objBox.Text = String.Format("{0:0.00}", rsData.Item(DataCounter))
                                        Case OleDbType.Boolean
                                            newCheckBox.Checked = rsData.Item(DataCounter)
                                        Case OleDbType.UnsignedTinyInt
                                            objBox.Text = rsData.GetValue(DataCounter)
                                        Case OleDbType.BigInt
                                            objBox.Text = rsData.GetValue(DataCounter)
                                        Case OleDbType.DBTimeStamp
                                            objBox.Text = String.Format("{0:d}", rsData.Item(DataCounter))
                                        Case OleDbType.Variant, OleDbType.Guid, OleDbType.Binary
                                        Case Else
                                            objBox.Text = rsData.GetValue(DataCounter)
                                    End Select
                                End If


                                ' Sizing: the key column and Variant/Guid/Binary columns get a
                                ' 50px disabled box, so the key cannot be changed. FieldSize 255
                                ' or more gives a 512x128 multiline box and 4 or less gives 100px.
                                ' Anything else is 5px per character, e.g. size 40 gives 200px.
                                If FieldType = OleDbType.Boolean Then
                                    ' a check box keeps its own size
                                ElseIf objLabel.Text = sPrimaryKeyField Or FieldType = OleDbType.Variant Or FieldType = OleDbType.Guid Or FieldType = OleDbType.Binary Then
                                    objBox.Width = New Unit(50)
                                    objBox.Enabled = False
                                ElseIf FieldSize >= 255 Then
                                    objBox.Height = New Unit(128)
                                    objBox.Width = New Unit(512)
                                    objBox.TextMode = TextBoxMode.MultiLine
                                    objBox.Wrap = True
                                ElseIf FieldSize <= 4 Then
                                    objBox.Width = New Unit(100)
                                Else
                                    objBox.Width = New Unit(5 * FieldSize)
                                End If


                                PlaceHolder1.Controls.Add(objLabel)
                                PlaceHolder1.Controls.Add(New LiteralControl(": "))
                                If FieldType = OleDbType.Boolean Then
                                    PlaceHolder1.Controls.Add(newCheckBox)
                                Else
                                    PlaceHolder1.Controls.Add(objBox)
                                End If

                                PlaceHolder1.Controls.Add(New LiteralControl("<br>"))
                            End If
                            ' Keeps the reader column position in step with the field list; it
                            ' must advance exactly once per non-JOIN entry.
                            DataCounter += 1
                        Else
                            ' A JOIN entry renders nothing; its column name is looked up without
                            ' brackets, e.g. "[CustomerID]" becomes "CustomerID".
                            GetFieldTypeAndSize(Session("BaseTable"), lblName.Trim("["c, "]"c), FieldType, FieldSize)
                        End If

                    Next
                Catch ex As Exception
                    'Catch other errors here
                    Response.Write("<script>alert('ERROR! " & _
                        ex.Message & "')</script>")
                    ' Exit Select leaves the outer Select Case on Operation, so the reader and
                    ' connection cleanup after End Select still runs.
                    Exit Select
                Finally
                End Try

            ' Add mode shows no existing values: the unfiltered SQL2 only supplies column names
            ' through GetName, and inputs start empty apart from the default date.
            Case "AddNewLookupRecord"
                'add a row to the form for each field in the table
                'get the first table name and field name
                Try


                    objCommand = New SqlCommand(mySQLCommand, myConnection)
                    rsData = objCommand.ExecuteReader()

                    rsData.Read()
                    'fields in the first table are fixed,
                    'all linked through other key fields
                    For iCount = 0 To drpSelectedFields2.Items.Count - 1
                        tblName = drpSelectedFields2.Items(iCount).Text.Substring(0, _
                            drpSelectedFields2.Items(iCount).Text.IndexOf("."))

                        lblName = _
                            drpSelectedFields2.Items(iCount).Text.Substring(drpSelectedFields2.Items(iCount).Text.IndexOf(".") + 1)

                        'Check if field is a Mapping Field - as the Value will contain "] ON ["
                        If drpSelectedFields2.Items(iCount).Value.IndexOf("] ON [") = -1 Then

                            objLabel = New Label
                            objLabel.Font.Italic = True
                            objLabel.Font.Bold = True
                            objLabel.Text = rsData.GetName(DataCounter)
                            GetFieldTypeAndSize(Session("BaseTable"), objLabel.Text, FieldType, FieldSize)

                            ' Same dropdown as in edit mode, but with no preselection, so the
                            ' browser shows the first value.
                            If tblName <> "[" & Session("BaseTable") & "]" Then
                                Dim objDropDownBox As New DropDownList

                                objLabel.ID = "objLabel" & iCount.ToString
                                objDropDownBox.ID = "objBox" & iCount.ToString

                                Dim myConnection2 As SqlConnection = New SqlConnection(sConnect)
                                myConnection2.Open()

                                Dim objListCommand As SqlCommand = New SqlCommand("SELECT " & QuoteIdentifier(lblName) & " FROM " & QuoteIdentifier(tblName) _
                                    & " ORDER BY " & QuoteIdentifier(lblName), myConnection2)
                                'Get DropdownList of all Keynumbers from FirstTable
                                objListCommand.CommandType = CommandType.Text

                                Dim rsList As SqlDataReader

                                rsList = objListCommand.ExecuteReader()

                                Do While rsList.Read()
                                    objDropDownBox.Items.Add(rsList(0))
                                Loop

                                PlaceHolder1.Controls.Add(objLabel)
                                PlaceHolder1.Controls.Add(New LiteralControl(": "))
                                PlaceHolder1.Controls.Add(objDropDownBox)
                                PlaceHolder1.Controls.Add(New LiteralControl("<br>"))

                                rsList.Close()
                                myConnection2.Close()
                            Else
                                objLabel.ID = "objLabel" & iCount.ToString

                                If FieldType = OleDbType.Boolean Then
                                    newCheckBox = New CheckBox
                                    newCheckBox.ID = "objBox" & iCount.ToString
                                Else
                                    objBox = New TextBox
                                    objBox.ID = "objBox" & iCount.ToString
                                End If

                                ' Unlike edit mode, the key column is not disabled here, so a
                                ' value can be typed for it; only Variant, Guid and Binary boxes
                                ' are locked.
                                Select Case FieldType
                                    Case OleDbType.Boolean ' a check box keeps its own size
                                    Case OleDbType.Variant, OleDbType.Guid, OleDbType.Binary
                                        objBox.Width = New Unit(50)
                                        objBox.Enabled = False
                                    Case Else

                                        If FieldSize >= 255 Then
                                            objBox.Height = New Unit(128)
                                            objBox.Width = New Unit(512)
                                            objBox.TextMode = TextBoxMode.MultiLine
                                            objBox.Wrap = True
                                        ElseIf FieldSize <= 4 Then
                                            objBox.Width = New Unit(100)
                                            '24 Sep 98 -- specific code for 'date' fields
                                        ElseIf FieldType = OleDbType.DBTimeStamp Then
                                            objBox.Width = New Unit(5 * FieldSize)
                                            objBox.Text = Today
                                        Else
                                            objBox.Width = New Unit(5 * FieldSize)
                                        End If
                                End Select

                                PlaceHolder1.Controls.Add(objLabel)
                                PlaceHolder1.Controls.Add(New LiteralControl(": "))

                                If FieldType = OleDbType.Boolean Then
                                    PlaceHolder1.Controls.Add(newCheckBox)
                                Else
                                    PlaceHolder1.Controls.Add(objBox)
                                End If

                                PlaceHolder1.Controls.Add(New LiteralControl("<br>"))
                            End If
                            DataCounter += 1
                        End If
                    Next

                Catch ex As Exception

                    Response.Write("<script>alert('ERROR! " & _
                        ex.Message & "')</script>")

                Finally
                End Try

        End Select
        ' rsData is still Nothing when Operation matched neither case. Readers are closed before
        ' their connections.
        If Not rsData Is Nothing Then rsData.Close()
        cn.Close()
        myConnection.Close()

    End Sub

    ''' <summary>
    ''' Deletes the row whose key value was posted in txtId from the current mode's table, then
    ''' rebinds the grid for that mode.
    ''' </summary>
    Sub DataGrid1_delete(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs)

        Dim PK_Value As String = Nothing
        ' A missing or empty txtId shows an alert and returns before anything is deleted.
        If Request.Form.Get("txtId") = "" Or Request.Form.Get("txtId") = Nothing Then
            Datagrid2.Visible = False
            Response.Write("<script>alert('No Record Selected!')</script>")
            Exit Sub
        End If


        ' TABLE_MODE deletes from the chosen table and LOOKUP_MODE from the lookup's base table;
        ' any other mode leaves sTableName at its previous value.
        Select Case Session("Mode")
            Case "TABLE_MODE"
                sTableName = CType(Session("Table"), String)
            Case "LOOKUP_MODE"
                sTableName = CType(Session("BaseTable"), String)
        End Select

        PK_Value = Request.Form.Get("txtId")

        Dim sConnect As String = CType(Session("ConnectString"), String)
        Dim myConnection As SqlConnection = New SqlConnection(sConnect)
        Dim sPrimaryKey As String = CType(Session("PrimaryKeyName"), String)
        Dim myCommand As SqlCommand
        ' The table name is bracketed, the key name is inserted as stored in session, and only the
        ' key value is bound as a parameter.
        Dim myDeleteQuery As String = "DELETE FROM [" & sTableName & "] WHERE " & sPrimaryKey & "=@PK_Value"
        myCommand = New SqlCommand(myDeleteQuery, myConnection)
        myCommand.Parameters.Add(New SqlParameter("@PK_Value", PK_Value))

        myConnection.Open()

        Try
            myCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' The message passes through JsStringEncode before it is placed inside the alert's
            ' string literal.
            Response.Write("<script>alert('ERROR! " & JsStringEncode(ex.Message) & "')</script>")
        End Try
        myConnection.Close()

        ' Rebinding fails when the deleted row was alone on the last page. E.g. 11 rows at page
        ' size 5, viewing page index 2: after the delete, 2 pages remain, so the index equals
        ' PageCount. The catch then steps back one page and rebinds.
        Try
            Select Case Session("Mode")

                Case "TABLE_MODE"
                    BindDataGrid()

                Case "LOOKUP_MODE"
                    ExecuteSQL()

            End Select

        Catch ex As Exception

            If DataGrid1.CurrentPageIndex = DataGrid1.PageCount Then
                DataGrid1.CurrentPageIndex -= 1

                Select Case Session("Mode")

                    Case "TABLE_MODE"
                        BindDataGrid()

                    Case "LOOKUP_MODE"
                        ExecuteSQL()

                End Select
            End If

        End Try
        Datagrid2.Visible = True
    End Sub

    ''' <summary>
    ''' Re-brackets a name and doubles any inner "]": "a]b" gives "[a]]b]", "[Orders]" stays
    ''' "[Orders]", and an empty name gives "[]".
    ''' </summary>
    Private Function QuoteIdentifier(ByVal sName As String) As String
        Dim sInner As String = sName
        If sInner.Length >= 2 AndAlso sInner.StartsWith("[") AndAlso sInner.EndsWith("]") Then
            sInner = sInner.Substring(1, sInner.Length - 2)
        End If
        Return "[" & sInner.Replace("]", "]]") & "]"
    End Function


#End Region
End Class
