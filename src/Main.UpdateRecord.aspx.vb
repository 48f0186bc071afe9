Imports System.IO
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic

Partial Public Class WebForm1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' This field is declared WithEvents in this part of the class, and btnUpdate_Click makes it
    ''' visible before a table-mode update.
    ''' </summary>
    Protected WithEvents CustomValidator1 As CustomValidator

    ''' <summary>
    ''' Saves edits for the record whose key name and value are in Session("PrimaryKeyName") and
    ''' Session("Rec_ID"), branching on Session("Mode"); other modes do nothing. In table mode, the
    ''' single field named by Session("UpdatedField") is set from txtFieldValue or chkValue after
    ''' conversion to its type, and the detail grid is refreshed. In look-up mode, all edited
    ''' base-table fields go into one UPDATE, with looked-up choices first turned into their tables'
    ''' key values; exactly one changed row returns to Main.aspx.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        Dim sKeyName As String
        Dim sKeyValue As String


        sKeyName = Session("PrimaryKeyName")
        sKeyValue = Session("Rec_ID")


        Select Case Session("Mode")

            Case "TABLE_MODE"

                Dim FieldLength, FieldSize As Integer
                Dim cmdUpdate As SqlClient.SqlCommand
                Dim lRowsAffected As Long
                Dim ConStr As String



                CustomValidator1.Visible = True


                ' Both values come from session, and a missing one reads as 0. A value longer than
                ' the field, e.g. 12 characters for size 10, skips the update entirely, while the
                ' buttons below are still reset.
                FieldLength = Session("ValueLength")
                FieldSize = Session("FieldSize")


                If FieldLength <= FieldSize Then

                    ConStr = Session("ConnectString")
                    Dim DbCn As New SqlClient.SqlConnection(ConStr)

                    Dim sSQL, sFieldName As String


                    sTableName = Session("Table")
                    sFieldName = Session("UpdatedField")

                    '-------------------------------------------------- Get Field Type Hashtable ------------------------------------------------------

                    hshFieldType = Session("hshFieldType")

                    '----------------------- Determine if the number is a string, a data type or an other type of a value ------------------------------

                    Select Case hshFieldType(sKeyName)

                        '------------------------------------ STRING, DATETIME, SMALLDATETIME -----------------------------------------------------------

                        Case OleDb.OleDbType.Char, OleDb.OleDbType.WChar, OleDb.OleDbType.DBTimeStamp
                            ' Both branches produce the same statement text. The new value and the
                            ' key always travel as the @FieldValue and @KeyValue parameters,
                            ' whatever the key's type.
                            sSQL = "Update [" + sTableName + "] SET [" + sFieldName + "] = @FieldValue WHERE " + sKeyName + "=@KeyValue"

                            '------------------------------------ NUMBERS ----------------------------------------------------------------------------

                        Case Else
                            sSQL = "Update [" + sTableName + "] SET [" + sFieldName + "] = @FieldValue WHERE " + sKeyName + "=@KeyValue"

                    End Select

                    '------------------------------------------------- Create a Parameterized SQL Command -------------------------------------------------

                    cmdUpdate = New SqlClient.SqlCommand(sSQL, DbCn)
                    ' Add(name, value) infers the parameter type from the .NET value, so the key
                    ' goes as a string and SQL Server converts it for the comparison.
                    cmdUpdate.Parameters.Add("@KeyValue", sKeyValue)

                    '------------------------------------- Load the Command with values based on data type ------------------------------------------------

                    Try
                        ' The conversion follows the edited field's type, so bad input such as
                        ' "12a" for an Integer, or 70000 for a SmallInt, throws here and is
                        ' reported before any connection opens. A TINYINT value is converted as
                        ' Int16, so 300 passes here and is left for the server to refuse.
                        Select Case hshFieldType(sFieldName)

                            '-------------------------------- INT2 -------------------------------
                            Case OleDb.OleDbType.SmallInt
                                cmdUpdate.Parameters.Add("@FieldValue", Convert.ToInt16(Me.txtFieldValue.Text))

                                '-------------------------------- INT4 -------------------------------
                            Case OleDb.OleDbType.Integer
                                cmdUpdate.Parameters.Add("@FieldValue", Convert.ToInt32(Me.txtFieldValue.Text))

                                '-------------------------------- FLOAT4 -----------------------------
                            Case OleDb.OleDbType.Double
                                cmdUpdate.Parameters.Add("@FieldValue", Convert.ToDouble(Me.txtFieldValue.Text))

                                '-------------------------------- CURRENCY ---------------------------
                            Case OleDb.OleDbType.Currency
                                cmdUpdate.Parameters.Add("@FieldValue", Convert.ToDecimal(Me.txtFieldValue.Text))

                                '-------------------------------- BIT --------------------------------
                            Case OleDb.OleDbType.Boolean
                                ' For bit columns the check box state is used and txtFieldValue is
                                ' ignored.
                                cmdUpdate.Parameters.Add("@FieldValue", Me.chkValue.Checked)

                                '-------------------------------- TINYINT ----------------------------
                            Case OleDb.OleDbType.UnsignedTinyInt
                                cmdUpdate.Parameters.Add("@FieldValue", Convert.ToInt16(Me.txtFieldValue.Text))

                                '-------------------------------- INT8 -------------------------------
                            Case OleDb.OleDbType.BigInt
                                cmdUpdate.Parameters.Add("@FieldValue", Convert.ToInt64(Me.txtFieldValue.Text))

                                '-------------------------------- DATETIME ------------
                            Case OleDb.OleDbType.DBTimeStamp
                                cmdUpdate.Parameters.Add("@FieldValue", Convert.ToDateTime(Me.txtFieldValue.Text))

                                '-------------------------------- DEFAULT (Leave as string - if your DB can convert) --------------------------------------------
                            Case Else
                                ' Types not listed are sent as the raw text for the server to
                                ' convert.
                                cmdUpdate.Parameters.Add("@FieldValue", Me.txtFieldValue.Text)

                        End Select
                    Catch ex As Exception
                        Response.Write("<script>alert('(3) ERROR: Invalid " + Chr(34) + sFieldName + Chr(34) + "!')</script>")
                        Exit Sub
                    End Try

                    '-------------------------------------------------- Open the connection ------------------------------------------------------

                    DbCn.Open()

                    '-------------------------------------------------- Execute the Update -------------------------------------------------------

                    Try
                        lRowsAffected = cmdUpdate.ExecuteNonQuery()
                    Catch ex As Exception
                        ' A refused update changes no row and is reported below.
                    End Try
                    ' Any count other than one, including zero after a caught failure or several
                    ' rows sharing the key value, raises alert (4). Rows already changed stay
                    ' changed.
                    If lRowsAffected <> 1 Then
                        Response.Write("<script>alert('(4) ERROR: Updating Record!')</script>")
                    End If

                    DbCn.Close()

                    '-------------------------------------------------- Repopulate the Grid ---------------------------------------------------------

                    GetDetails(sTableName, sKeyValue)

                End If

                '-------------------------------------------------- Reset the page buttons ------------------------------------------------------

                Datagrid2.Visible = True
                ' The view is restored even when the length check skipped the update, so the user
                ' always returns to the detail grid.
                txtFieldValue.Visible = False
                chkValue.Visible = False
                btnCancel.Visible = False
                btnUpdate.Visible = False
                btnGrid.Visible = True


            Case "LOOKUP_MODE"

                Dim objLabel2 As Label
                Dim objList As DropDownList
                Dim sConStr, sKey, sLookupTable As String
                Dim i As Integer
                Dim dt As DataTable
                Dim cn2 As SqlClient.SqlConnection
                Dim cmdSelect As SqlClient.SqlCommand
                Dim result As SqlClient.SqlDataReader
                Dim newText As String
                Dim chkbox As CheckBox
                Dim fvalue As TextBox

                Dim valueTime As DateTime
                Dim ex As Exception

                Dim lookupKey As String
                Dim LookupHash As Hashtable
                Dim sLinkedField As String
                Dim sqlParams As New Hashtable

                ' The parsing expects a key name such as "[Orders].[OrderID]". The dot is at 8, so
                ' Substring(10) gives "OrderID]", and removing the last character leaves
                ' "OrderID".
                lookupKey = sKeyName.Substring(sKeyName.IndexOf(".") + 2) 'Extract only the look-up key part
                lookupKey = lookupKey.Remove(lookupKey.Length - 1, 1)
                '------------------------------------------ Create Connection -----------------------------------------------------------

                sConStr = Session("ConnectString")

                ' cn2 is a SqlClient connection used for the data queries and the update. The cn
                ' field, opened from Session("ConnectString2"), serves only the OLE DB schema
                ' look-ups.
                cn2 = New SqlClient.SqlConnection(sConStr)
                LookupHash = New Hashtable
                '--------------------------------------------- Get Values for 1st SQL statement -----------------------------------------
                For i = 0 To drpSelectedFields2.Items.Count - 1 'Select all looked-up tables
                    ' First pass: each item whose text does not start with "[" plus the base table
                    ' name is a looked-up field, and its drop-down is "objBox" plus the item's
                    ' index. For a value such as "[Customers].[Name]", sLookupTable is
                    ' "[Customers]" (up to the first "]") and sLinkedField is "[Name]" (skipping
                    ' "]" and the dot).
                    If Not drpSelectedFields2.Items(i).Text.StartsWith("[" & Session("BaseTable")) Then
                        '---------------------------------------------------- Get corresponding field -----------------------------------------------------------
                        objList = CType(Page.FindControl("objBox" + i.ToString), DropDownList)
                        sLookupTable = drpSelectedFields2.Items(i).Value.Substring(0, drpSelectedFields2.Items(i).Value.IndexOf("]") + 1)
                        sLinkedField = drpSelectedFields2.Items(i).Value.Substring(drpSelectedFields2.Items(i).Value.IndexOf("]") + 2)

                        '-------------------------------------------------- Open the connection and get table name ---------------------------------------
                        cn.ConnectionString = Session("ConnectString2")
                        cn.Open()
                        ' The brackets are trimmed because the schema restriction takes the bare
                        ' table name. Only the first key column of the look-up table is used.
                        dt = cn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Primary_Keys, New Object() {sDatabase, "dbo", sLookupTable.Trim("["c, "]"c)})

                        '------------------------------------------------- Extract data ------------------------------------------------------

                        If dt.Rows.Count > 0 Then
                            Dim pkname As String = dt.Rows(0).Item(3).ToString
                            Dim selectedText As String = objList.Items(objList.SelectedIndex).Text
                            ' Single quotes are doubled so that the chosen text stays inside the
                            ' quoted literal, e.g. O'Neil becomes 'O''Neil'.
                            Dim selectedValue As String = objList.SelectedValue.Replace("'", "''")


                            ' The query maps the chosen text back to the key of the look-up row
                            ' whose linked field holds it. Only the first row read is used; when
                            ' no row matches, Read returns False and Item(0) throws.
                            sSQL = "SELECT [" & pkname & "] FROM " & sLookupTable & " WHERE " & sLinkedField & "='" & selectedValue & "'"
                            cmdSelect = New SqlClient.SqlCommand(sSQL, cn2)
                            cmdSelect.CommandType = CommandType.Text
                            cn2.Open()
                            result = cmdSelect.ExecuteReader
                            result.Read()
                            ' Entries are keyed by the bracketed look-up table name, so two fields
                            ' from the same look-up table leave only the later key value.
                            LookupHash.Item(sLookupTable) = result.Item(0)
                            cn2.Close()

                            '------------------------------------ Print an error message if table doesn't have a primary key ------------------------

                        Else
                            ' A look-up table without a key gets no LookupHash entry, so its join
                            ' field is left out of the SET list below.
                            Response.Write("<script>alert('(2) ERROR: Lookup table does not have a primary key!')</script>")

                        End If

                        ' cn is closed on each pass because the next pass opens it again with the
                        ' same string.
                        cn.Close()
                    End If

                Next

                '------------------------------------------ Construct the update command -----------------------------------------------------------
                sSQL = "UPDATE [" + CStr(Session("BaseTable")) + "] SET "

                ' Second pass over every grid field, each with its column name in the label
                ' "objLabel" plus its index. Items whose value lacks "] ON [" are base-table
                ' columns, read from the "objBox" control with the same index. The others are
                ' joins, whose new value is the key found in the first pass.
                For i = 0 To drpSelectedFields2.Items.Count - 1 'Select all fields in the datagrid
                    '---------------------------------------------------- Get corresponding field -----------------------------------------------------------
                    objLabel2 = CType(Page.FindControl("objLabel" + i.ToString), Label)
                    If drpSelectedFields2.Items(i).Value.IndexOf("] ON [") = -1 Then
                        '----------------------------------------------------- Get the text from the Grid -------------------------------------------------------

                        Select Case hshFieldType(objLabel2.Text)

                            ' Bit columns are written as a literal: Convert.ToDecimal gives 1 for
                            ' a checked box and 0 otherwise, e.g. "[Active]=1,".
                            Case OleDb.OleDbType.Boolean ' In case of data type bit...
                                Try
                                    chkbox = CType(Page.FindControl("objBox" + i.ToString), CheckBox)
                                    sSQL = sSQL + "[" + objLabel2.Text + "]=" + CStr(Convert.ToDecimal(chkbox.Checked)) + ","
                                Catch ex
                                    ' When no control exists for this index, FindControl returns
                                    ' Nothing and the member access throws a null-reference error.
                                    ' That error is passed over, so the field is simply left out;
                                    ' any other error shows alert (1), and the loop goes on.
                                    If ex.Message <> "Object reference not set to an instance of an object." Then
                                        Response.Write("<script>alert('(1) UNKNOWN ERROR!')</script>")
                                    End If
                                End Try

                            Case Else

                                Try
                                    fvalue = CType(Page.FindControl("objBox" + i.ToString), TextBox)


                                    ' The key column itself is never set, and an empty box leaves
                                    ' its column out of SET, so a value cannot be blanked from
                                    ' this form.
                                    If objLabel2.Text <> lookupKey And fvalue.Text <> "" Then
                                        sSQL = sSQL + "[" + objLabel2.Text + "]="

                                        '------------------------------- The value is passed to the command as a parameter --------------------------------------------
                                        newText = fvalue.Text

                                        Select Case hshFieldType(objLabel2.Text)

                                            '----------------------------------- STRING, DATETIME, SMALLDATETIME -----------------------------------------------------------

                                            Case OleDb.OleDbType.Char, OleDb.OleDbType.WChar, OleDb.OleDbType.DBTimeStamp
                                                ' The parameter name carries the item index, e.g.
                                                ' item 3 gives "@p3", so each field has its own
                                                ' entry in sqlParams.
                                                sSQL = sSQL + "@p" + i.ToString + ","
                                                sqlParams("@p" + i.ToString) = newText

                                                ' CDate only checks that the text reads as a date,
                                                ' and the parameter still holds the text. A bad date
                                                ' ends the method with alert (3) before anything is
                                                ' written.
                                                If hshFieldType(objLabel2.Text) = OleDb.OleDbType.DBTimeStamp Then
                                                    Try
                                                        valueTime = CDate(newText)
                                                    Catch ex
                                                        Response.Write("<script>alert('(3) ERROR: Invalid " + Chr(34) + objLabel2.Text + Chr(34) + "!')</script>")
                                                        Exit Sub

                                                    End Try
                                                End If

                                                '----------------------------------- BIT ---------------------------------------------------------------------------------------
                                            Case OleDb.OleDbType.Boolean
                                                Me.sSQL = Me.sSQL + "[" + objLabel2.Text + "]=" + fvalue.Text

                                                '----------------------------------- NUMBERS -----------------------------------------------------------------------------------
                                            Case Else
                                                ' Numbers are also passed as text for the server to
                                                ' convert.
                                                sSQL = sSQL + "@p" + i.ToString + ","
                                                sqlParams("@p" + i.ToString) = newText

                                        End Select
                                    End If


                                Catch ex
                                    ' This is the same handling as for bit fields, with alert (2)
                                    ' for errors other than a missing control.
                                    If ex.Message <> "Object reference not set to an instance of an object." Then
                                        Response.Write("<script>alert('(2) UNKNOWN ERROR!')</script>")
                                    End If

                                End Try

                        End Select
                    Else
                        '------------------------------- Parse the values -------------------------------------------
                        For Each sKey In LookupHash.Keys
                            ' Take a value such as "[Customers] ON
                            ' [Orders].[CustID]=[Customers].[ID]": the part before " ON " is
                            ' "[Customers]". When that matches a LookupHash key, the column after
                            ' the first dot in the item text is set to the looked-up key, e.g.
                            ' "[CustID]=@p4,".
                            sLookupTable = drpSelectedFields2.Items(i).Value.Substring(0, drpSelectedFields2.Items(i).Value.IndexOf(" ON "))

                            If sKey = sLookupTable Then
                                sSQL = sSQL + drpSelectedFields2.Items(i).Text.Substring(drpSelectedFields2.Items(i).Text.IndexOf(".") + 1) + "="
                                newText = LookupHash.Item(sKey)


                                '----------------------------------- The value is passed to the command as a parameter ------------------------------------------------------------------
                                sSQL = sSQL + "@p" + i.ToString + ","
                                sqlParams("@p" + i.ToString) = newText

                            End If
                        Next

                    End If

                Next


                ' Every SET entry ends in a comma, so the last one is cut here. If no entry was
                ' added, the text still ends in "SET " and the server refuses it on execution.
                If sSQL.EndsWith(",") Then
                    sSQL = sSQL.Remove(sSQL.Length - 1, 1)

                End If

                '----------------------- Determine if the number is a string, a data type or an other type of a value ------------------------------

                Select Case hshFieldType(lookupKey)

                    '------------------------------------ STRING, DATETIME, SMALLDATETIME -----------------------------------------------------------

                    Case OleDb.OleDbType.Char, OleDb.OleDbType.WChar, OleDb.OleDbType.DBTimeStamp
                        ' Both branches give the same WHERE clause, and the key value is bound
                        ' below as @KeyValue whatever its type.
                        sSQL = sSQL + " WHERE " + lookupKey + "=@KeyValue"

                        '------------------------------------ NUMBERS ----------------------------------------------------------------------------

                    Case Else
                        sSQL = sSQL + " WHERE " + lookupKey + "=@KeyValue"

                End Select

                '------------------------------------------------- Save to table -----------------------------------------------------------------
                Dim cmdUpdate As SqlClient.SqlCommand
                cmdUpdate = New SqlClient.SqlCommand(sSQL, cn2)
                ' Each parameter is matched by name, so the Hashtable's enumeration order does not
                ' matter.
                cmdUpdate.Parameters.Add("@KeyValue", sKeyValue)
                Dim sqlParam As DictionaryEntry
                For Each sqlParam In sqlParams
                    cmdUpdate.Parameters.Add(CStr(sqlParam.Key), sqlParam.Value)
                Next

                cn2.Open()

                ' The variable i is reused here to hold the affected-row count.
                i = cmdUpdate.ExecuteNonQuery
                cn2.Close()

                Session("Operation") = Nothing

                ' Only exactly one updated row counts as success. Response.Redirect ends the
                ' request, so the second clearing of Session("Operation") below runs only after
                ' the alert.
                If i = 1 Then
                    Response.Redirect("Main.aspx")
                Else
                    Response.Write("<script>alert('(4) ERROR: Updating Record!')</script>")
                End If

                Session("Operation") = Nothing

        End Select

    End Sub

    ''' <summary>
    ''' Inserts a new base-table row from the same look-up edit controls that btnUpdate_Click reads.
    ''' It first turns each looked-up choice into its look-up row's key. It then gathers parallel
    ''' lists of column names and values, sending values as parameters and cutting character values
    ''' to the column size. Finally it runs one INSERT. Success redirects to Main.aspx; a failed
    ''' insert writes the SQL and message to Error.dat and shows alert (9).
    ''' </summary>
    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click

        Dim sConStr As String = Session("ConnectString")
        Dim cn2 As New SqlClient.SqlConnection(sConStr)
        Dim cmdSelect As SqlClient.SqlCommand
        Dim dt As DataTable
        Dim result As SqlClient.SqlDataReader

        Dim sKeyName, lookupKey As String


        '--------------------------------------- Get Table name ----------------------------------------

        sKeyName = Session("PrimaryKeyName")
        ' The key name is parsed as in btnUpdate_Click, e.g. "[Orders].[OrderID]" gives "OrderID",
        ' and that column is kept out of the insert below.
        lookupKey = sKeyName.Substring(sKeyName.IndexOf(".") + 2) 'Extract only the look-up key part
        lookupKey = lookupKey.Remove(lookupKey.Length - 1, 1)

        '------------------------------------------------- Retrieve Lookup Entries -----------------------------------------------------------------

        Dim newText As String
        Dim LookupHash As New Hashtable
        Dim i As Integer
        Dim objLabel2 As Label
        Dim objList As DropDownList
        Dim sLinkedField As String
        Dim sLookupTable As String

        ' This first pass matches the one in the look-up update: each looked-up field's chosen
        ' text becomes its look-up row's key, stored in LookupHash under the bracketed table name.
        For i = 0 To drpSelectedFields2.Items.Count - 1 'Select all looked-up tables
            If Not drpSelectedFields2.Items(i).Text.StartsWith("[" & Session("BaseTable")) Then

                '---------------------------------------------------- Get corresponding field -----------------------------------------------------------
                objList = CType(Page.FindControl("objBox" + i.ToString), DropDownList)
                sLookupTable = drpSelectedFields2.Items(i).Value.Substring(0, drpSelectedFields2.Items(i).Value.IndexOf("]") + 1)
                sLinkedField = drpSelectedFields2.Items(i).Value.Substring(drpSelectedFields2.Items(i).Value.IndexOf("]") + 2)

                '-------------------------------------------------- Open the connection and get table name ---------------------------------------
                cn.ConnectionString = Session("ConnectString2")
                cn.Open()
                dt = cn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Primary_Keys, New Object() {sDatabase, "dbo", sLookupTable.Trim("["c, "]"c)})


                '------------------------------------------------- Extract data ------------------------------------------------------

                If dt.Rows.Count > 0 Then
                    Dim pkname As String = dt.Rows(0).Item(3).ToString
                    Dim selectedText As String = objList.Items(objList.SelectedIndex).Text
                    Dim selectedValue As String = objList.SelectedValue.Replace("'", "''")


                    ' When the chosen text matches no look-up row, Read returns False and Item(0)
                    ' throws, ending the copy before anything is inserted.
                    sSQL = "SELECT [" & pkname & "] FROM " & sLookupTable & " WHERE " & sLinkedField & "='" & selectedValue & "'"
                    cmdSelect = New SqlClient.SqlCommand(sSQL, cn2)
                    cmdSelect.CommandType = CommandType.Text
                    cn2.Open()
                    result = cmdSelect.ExecuteReader
                    result.Read()
                    LookupHash.Item(sLookupTable) = result.Item(0)
                    cn2.Close()

                    '------------------------------------ Print an error message if table doesn't have a primary key ------------------------

                Else
                    ' The table then has no LookupHash entry, so its join column is left out of
                    ' the new row.
                    Response.Write("<script>alert('(6) ERROR: Lookup table does not have a primary key!')</script>")

                End If

                cn.Close()
            End If

        Next

        Dim key, sTableField As String
        Dim FieldNames As String
        Dim FieldValues As String
        Dim FieldSize As Integer
        Dim fvalue As TextBox
        Dim FieldType As Integer
        Dim chkbox As CheckBox
        Dim valueTime As DateTime
        Dim sqlParams As New Hashtable

        '--------------------------------------------- Get Names and Values ------------------------------------------

        For i = 0 To drpSelectedFields2.Items.Count - 1 'Select all fields in the datagrid
            '---------------------------------------------------- Get corresponding field -----------------------------------------------------------
            objLabel2 = CType(Page.FindControl("objLabel" + i.ToString), Label)
            If drpSelectedFields2.Items(i).Value.IndexOf("] ON [") = -1 Then
                '----------------------------------------------------- Get the text from the Grid -------------------------------------------------------

                Select Case hshFieldType(objLabel2.Text)

                    ' Bit columns add their name and a literal 1 or 0 to the two lists together,
                    ' e.g. "[Active]," and "1,".
                    Case OleDb.OleDbType.Boolean ' In case of data type bit...
                        Try
                            chkbox = CType(Page.FindControl("objBox" + i.ToString), CheckBox)
                            newText = chkbox.Text.Replace("'", "''")

                            ' FieldNames and FieldValues start as Nothing, which "+" treats as an
                            ' empty string. Each branch appends to both at once, so a name and its
                            ' value keep the same position.
                            FieldNames = FieldNames + "[" + objLabel2.Text + "],"
                            FieldValues = FieldValues + CStr(Convert.ToDecimal(chkbox.Checked)) + ","

                        Catch ex As Exception
                            If ex.Message <> "Object reference not set to an instance of an object." Then
                                Response.Write("<script>alert('(1) UNKNOWN ERROR!')</script>")
                            End If
                        End Try

                    Case Else

                        Try
                            fvalue = CType(Page.FindControl("objBox" + i.ToString), TextBox)


                            ' An empty box adds nothing to either list, so that column is left out
                            ' of the row, as is the key column checked just below.
                            If fvalue.Text <> "" Then
                                newText = fvalue.Text

                                If lookupKey <> objLabel2.Text Then
                                    FieldNames = FieldNames + "[" + objLabel2.Text + "],"

                                    Select Case hshFieldType(objLabel2.Text)
                                        '-------------------------------------------- CHAR AND VARCHAR -------------------------------------------------------
                                        Case OleDb.OleDbType.Char, OleDb.OleDbType.WChar, OleDb.OleDbType.DBTimeStamp
                                            ' Text longer than FieldSize is cut to that many
                                            ' characters, e.g. size 10 turns "Springfield Heights"
                                            ' into "Springfiel". Text of exactly FieldSize
                                            ' characters is kept whole.
                                            GetFieldTypeAndSize(Session("BaseTable"), objLabel2.Text, FieldType, FieldSize)
                                            If newText.Length >= FieldSize Then newText = newText.Substring(0, FieldSize)

                                            FieldValues = FieldValues + "@p" + i.ToString + ","
                                            sqlParams("@p" + i.ToString) = newText

                                            ' The date check runs on the cut text and ends the
                                            ' copy with alert (5) before anything is inserted.
                                            If hshFieldType(objLabel2.Text) = OleDb.OleDbType.DBTimeStamp Then
                                                Try
                                                    valueTime = CDate(newText)
                                                Catch ex As Exception
                                                    Response.Write("<script>alert('(5) ERROR: Invalid " + Chr(34) + objLabel2.Text + Chr(34) + "!')</script>")
                                                    Exit Sub

                                                End Try
                                            End If

                                        Case Else
                                            FieldValues = FieldValues + "@p" + i.ToString + ","
                                            sqlParams("@p" + i.ToString) = newText
                                    End Select
                                End If
                            End If


                        Catch ex As Exception
                            ' Errors other than a missing control write the grid's SQL label and
                            ' the message to Error.dat and show alert (15). The loop then goes on
                            ' with the next field.
                            If ex.Message <> "Object reference not set to an instance of an object." Then
                                Dim filepath As String
                                Dim wr As StreamWriter

                                filepath = Server.MapPath("Error.dat")

                                wr = File.CreateText(filepath)
                                wr.WriteLine(lblSQL.Text)
                                wr.WriteLine(ex.Message)
                                wr.Close()

                                filepath = filepath.Replace("\", "\\")
                                Response.Write("<script>alert('(15) ERROR: Problem with SQL execution. Please send the file " + Chr(34) + filepath + Chr(34) + " for analysis!')</script>")

                            End If

                        End Try
                End Select
            Else
                '------------------------------- Parse the values -------------------------------------------
                For Each key In LookupHash.Keys
                    ' For a value such as "[Customers] ON [Orders].[CustID]=[Customers].[ID]", "
                    ' ON " starts at 11 and "=" at 32. The text from 15, of length 32-11-4=17, is
                    ' "[Orders].[CustID]", and its part after the dot, "[CustID]", becomes the
                    ' column name. sTableField is "[Customers]".
                    Dim nOnIndex, nEqualsIndex As Integer
                    nOnIndex = drpSelectedFields2.Items(i).Value.IndexOf(" ON ")
                    nEqualsIndex = drpSelectedFields2.Items(i).Value.IndexOf("=")
                    sTableField = drpSelectedFields2.Items(i).Value.Substring(0, drpSelectedFields2.Items(i).Value.IndexOf(" ON "))


                    sLookupTable = drpSelectedFields2.Items(i).Value.Substring(nOnIndex + 4, nEqualsIndex - nOnIndex - 4)
                    sLookupTable = sLookupTable.Substring(sLookupTable.IndexOf(".") + 1)

                    ' The column is added only when its look-up table is in LookupHash, that is,
                    ' when its key was found in the first pass.
                    If key = sTableField Then
                        FieldNames = FieldNames + sLookupTable + ","
                        newText = LookupHash.Item(key)

                        '----------------------------------- The value is passed to the command as a parameter ------------------------------------------------------------------
                        FieldValues = FieldValues + "@p" + i.ToString + ","
                        sqlParams("@p" + i.ToString) = newText

                    End If
                Next
            End If
        Next

        ' The trailing commas are removed here. If no field was collected, FieldNames is still
        ' Nothing and this line throws.
        FieldNames = FieldNames.Remove(FieldNames.Length - 1, 1)
        FieldValues = FieldValues.Remove(FieldValues.Length - 1, 1)
        ' For example, Qty from item 1 and CustID from item 4 give "INSERT [Orders]
        ' ([Qty],[CustID]) VALUES (@p1,@p4)".
        sSQL = "INSERT [" + CStr(Session("BaseTable")) + "] (" + FieldNames + ") VALUES (" + FieldValues + ")"


        Dim cmdUpdate As SqlClient.SqlCommand
        cmdUpdate = New SqlClient.SqlCommand(sSQL, cn2)
        Dim sqlParam As DictionaryEntry
        For Each sqlParam In sqlParams
            ' Parameters are matched by name, so the order in which the Hashtable yields them does
            ' not matter.
            cmdUpdate.Parameters.Add(CStr(sqlParam.Key), sqlParam.Value)
        Next

        cn2.Open()
        Try
            i = cmdUpdate.ExecuteNonQuery
            Response.Redirect("Main.aspx")

        Catch ex As Exception
            Dim filepath As String
            Dim wr As StreamWriter

            filepath = Server.MapPath("Error.dat")

            wr = File.CreateText(filepath)
            wr.WriteLine(sSQL)
            wr.WriteLine(ex.Message)
            wr.Close()

            filepath = filepath.Replace("\", "\\")
            Response.Write("<script>alert('(9) ERROR: Updating Record! Please send the file " + Chr(34) + filepath + Chr(34) + " for analysis!')</script>")

        Finally
            ' This block runs on success and failure alike, so cn2 is closed and
            ' Session("Operation") is cleared on every exit from the Try.
            cn2.Close()
            Session("Operation") = Nothing

        End Try
        Session("Operation") = Nothing

    End Sub

End Class
