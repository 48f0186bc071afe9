Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web.UI.WebControls
Partial Class WebForm1
    Inherits System.Web.UI.Page

    ' Save the item elements of the look-up list to a line-delimited file,
    ' <database name>-LookupList.lst) on the server.
    Private Sub SaveLookUpFiles()
        ' The file is rewritten in full each time. Its first line is the selected index, which is
        ' -1 when nothing is selected.
        Dim nCount As Integer
        Dim sLookupListFilename As String = Server.MapPath(txtDatabase.Text & "-LookupList.lst")
        Dim objLookups As StreamWriter
        objLookups = File.CreateText(sLookupListFilename)
        objLookups.WriteLine(drpLookupList.SelectedIndex)
        For nCount = 0 To drpLookupList.Items.Count - 1
            objLookups.WriteLine(drpLookupList.Items(nCount).ToString)
        Next
        objLookups.Close()


    End Sub

    ' Execute the SELECT query contained in lblSQL. Returns True is successful, 
    ' False if not.
    Private Function ExecuteSQL() As Boolean

        ' Fills a DataSet from the query in lblSQL and records the type of each usable column. It
        ' then binds the grid and resets to page 0 when the stored page is past the end. It jumps
        ' to the last page on request and updates the labels. Every failure writes Error.dat,
        ' closes the connection and leaves the result False.
        Dim nOrdinalCount As Integer
        ' The following integer determines whether the recordset should be reset to its first page.
        ' On initial run, records page = 0. Record page 0 is an empty page, therefore the page index
        ' must be set to 0 in that case-- the default page setting is record page = 1.
        Dim nResetFirstPage As Integer
        Dim bSuccess As Boolean = True
        Dim objConnection As New SqlConnection(Session("ConnectString"))
        objConnection.Open()
        Dim objCommand As New SqlDataAdapter(lblSQL.Text, objConnection)
        Dim objDS As New DataSet
        Try
            objCommand.Fill(objDS)
        Catch ex As Exception
            ExecuteSQL = False
            Dim sErrorFile As String = Server.MapPath("Error.dat")
            Dim objErrLog As StreamWriter = File.CreateText(sErrorFile)
            objErrLog.WriteLine(lblSQL.Text)
            objErrLog.WriteLine(ex.Message)
            objErrLog.Close()
            sErrorFile = sErrorFile.Replace("\", "\\")
            Response.Write("<script>alert('(10) ERROR: Problem with SQL execution. Please rebuild the current look-up list and send the file " & """" & sErrorFile & """" & " for analysis!')</script>")
            objConnection.Close()
            Exit Function
        End Try
        Dim sPrimKeyNameNoTable As String
        Dim sPrimaryKeyName As String = Session("PrimaryKeyName")
        ' The key name loses its table part: "[Orders].[OrderID]" becomes "[OrderID]", which is
        ' compared with each column name wrapped in brackets.
        sPrimKeyNameNoTable = sPrimaryKeyName.Substring(sPrimaryKeyName.IndexOf(".") + 1)
        For nOrdinalCount = 0 To objDS.Tables(0).Columns.Count - 1
            ' Binary, Object and Guid columns are skipped and do not take an ordinal.
            If (objDS.Tables(0).Columns(nOrdinalCount).DataType.Name <> "Byte[]" And _
                objDS.Tables(0).Columns(nOrdinalCount).DataType.Name <> "Object" And _
                objDS.Tables(0).Columns(nOrdinalCount).DataType.Name <> "Guid") Then
                ' A local declared inside a VB loop with no initializer keeps its value between
                ' passes. nOrdinal therefore counts 0, 1, 2 across the kept columns. For example,
                ' Id (Int32), Photo (Byte[]) and Name (String) give hshFieldType(0)="Int32" and
                ' hshFieldType(1)="String".
                Dim nOrdinal As Integer
                hshFieldType(nOrdinal) = objDS.Tables(0).Columns(nOrdinalCount).DataType.Name
                'Record the key name if this is the key.
                If "[" & objDS.Tables(0).Columns(nOrdinalCount).ColumnName & "]" = sPrimKeyNameNoTable Then
                    ' The stored key ordinal counts only kept columns, not all columns in the
                    ' DataSet.
                    nPrimaryKeyOrdinal = nOrdinal
                End If
                nOrdinal += 1
            End If
        Next

        ' The type table is kept in the session for later postbacks.
        Session("hshFieldType") = hshFieldType
        DataGrid1.DataSource = objDS
        Try
            DataGrid1.DataBind()
            ' Mono's DataGrid shows an empty page where .NET's raises this error for a page index past the last page.
            If DataGrid1.CurrentPageIndex > 0 And DataGrid1.CurrentPageIndex >= DataGrid1.PageCount Then Throw New HttpException("Invalid CurrentPageIndex value. It must be >= 0 and < the PageCount.")
        Catch ex As Exception
            ExecuteSQL = False
            Dim sErrorFile As String = Server.MapPath("Error.dat")
            Dim objErrLog As StreamWriter = File.CreateText(sErrorFile)
            objErrLog.WriteLine(ex.Message)
            objErrLog.Close()
            sErrorFile = sErrorFile.Replace("\", "\\")
            ' An out-of-range page only sets the reset flag. Any other binding error alerts the
            ' user and returns False.
            If ex.Message.StartsWith("Invalid CurrentPageIndex value") Then
                nResetFirstPage = 1
            Else
                Response.Write("<script>alert('(11) ERROR: Problem binding data source to datagrid! See " & """" & sErrorFile & """" & " for more information')</script>")
                objConnection.Close()
                Exit Function
            End If
        End Try
        If nResetFirstPage = 1 Then
            Try
                DataGrid1.CurrentPageIndex = 0
                ' If the rebind on page 0 works, the method goes on and ends by returning True,
                ' despite the False set in the catch above.
                DataGrid1.DataBind()
            Catch ex As Exception
                ExecuteSQL = False
                Dim sErrorFile As String = Server.MapPath("Error.dat")
                Dim objErrLog As StreamWriter = File.CreateText(sErrorFile)
                objErrLog.WriteLine(ex.Message)
                objErrLog.Close()
                sErrorFile = sErrorFile.Replace("\", "\\")
                Response.Write("<script>alert('(14) ERROR: Problem resetting page index! See " & """" & sErrorFile & """" & " for more information')</script>")
                objConnection.Close()
                Exit Function
            End Try
        End If

        ' Check to see if the user wants to end up on the last page of 
        ' the record set (or if they are entering Look-up Mode while in grid view).
        If chkGoToLast.Checked And Session("GoLast") Then
            ' The last page is PageCount - 1. It is kept in the session so later requests reopen
            ' the grid on it.
            DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
            Session("CurrentPageIndex") = DataGrid1.CurrentPageIndex
            DataGrid1.DataBind()
        End If

        ' Format "#,##0" adds thousands separators, so 12345 rows show as "12,345 records".
        lblNumRecs.Text = Format(objDS.Tables(0).Rows.Count, "#,##0") & " records"
        objConnection.Close()
        ' The query is stored in the session only after a successful bind.
        Session("SQL") = lblSQL.Text
        lblMode.Text = "Look-Up Mode (" & txtLookupList.Text & ")"
        lblSQL.Visible = False
        ExecuteSQL = True

    End Function


    ''' <summary>
    ''' Adds the chosen field as "[Table].[Field]" to the selected-field, criteria and sort lists. A
    ''' field whose text is already in the list is refused.
    ''' </summary>
    Private Sub btnAddField_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddField.Click
        Dim lstField As ListItem
        If drpSelectedFields2.Items.Count > 0 Then
            lstField = drpSelectedFields2.Items.FindByText("[" & drpBaseTables.SelectedValue & "].[" & drpBaseFields.SelectedItem.Text & "]")
        End If
        If lstField Is Nothing Then
            Dim sField As String
            Dim nFieldDropDownIndex As Integer
            sField = "[" & drpBaseTables.SelectedValue & "].[" & drpBaseFields.SelectedItem.Text & "]"
            drpSelectedFields2.Items.Add(sField)
            nFieldDropDownIndex = drpSelectedFields2.Items.IndexOf(drpSelectedFields2.Items.FindByText(sField))
            drpSelectedFields2.Items(nFieldDropDownIndex).Value = "[" & drpBaseTables.SelectedValue & "].[" & drpBaseFields.SelectedItem.Text & "]"
            drpCriteria.Items.Add(sField)
            drpSortField2.Items.Add(sField)
            ' The base table is always taken from the first selected field. For example,
            ' "[Orders].[Id]" gives Substring(1, 6), which is "Orders".
            Session("BaseTable") = drpSelectedFields2.Items(0).Value.Substring(1, drpSelectedFields2.Items(0).Value.IndexOf("]") - 1)
        Else
            Response.Write("<script>alert('" & """" & lstField.ToString & """" & " has already been selected!')</script>")
        End If

    End Sub


    Private Sub btnRemoveField2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveField2.Click
        'Removes selected field from listbox.
        Dim lstSelected As ListItem = drpSelectedFields2.SelectedItem
        ' The same ListItem is removed from all three lists. ListItem equality compares both text
        ' and value.
        drpSelectedFields2.Items.Remove(lstSelected)
        drpCriteria.Items.Remove(lstSelected)
        drpSortField2.Items.Remove(lstSelected)
    End Sub

    Private Sub drpBaseTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles drpBaseTables.SelectedIndexChanged
        GetTableFields(drpBaseTables.Items(drpBaseTables.SelectedIndex).ToString, 0)
        ' Criteria built for the previous table no longer apply, so they are cleared.
        txtCriteriaBox.Text = Nothing 'Empty Text Box
    End Sub

    ''' <summary>
    ''' For a linked field, the label shows the part after "=". For example, "[Customers] ON
    ''' [Orders].[CustID]=[Customers].[ID]" shows "[Customers].[ID]". Base-table fields and unlinked
    ''' fields show nothing.
    ''' </summary>
    Private Sub drpSelectedFields2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles drpSelectedFields2.SelectedIndexChanged
        Dim sFieldValue As String
        sFieldValue = drpSelectedFields2.Items(drpSelectedFields2.SelectedIndex).Value
        If sFieldValue.StartsWith("[" & Session("BaseTable")) Then
            lblLinkedField.Text = ""
        ElseIf sFieldValue.IndexOf("=") > 0 Then
            lblLinkedField.Text = sFieldValue.Substring(sFieldValue.IndexOf("=") + 1)
        Else
            lblLinkedField.Text = ""
        End If
    End Sub


    Private Sub btnExecuteSQL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExecuteSQL.Click
        SaveLookUpFiles()
        Session("EditFlag") = True
        ' ToggleSetup runs whether or not ExecuteSQL succeeded.
        ExecuteSQL()
        ToggleSetup()
    End Sub

    ''' <summary>
    ''' Replaces the whole selection with every field of the chosen table. Each entry's text uses
    ''' the field's text and its value uses the field's value. The base table is set straight from
    ''' the drop-down.
    ''' </summary>
    Private Sub btnAddAllFields_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAllFields.Click
        Dim nFieldCount As Integer
        drpSelectedFields2.Items.Clear()
        drpCriteria.Items.Clear()
        drpSortField2.Items.Clear()

        For nFieldCount = 0 To drpBaseFields.Items.Count - 1
            Dim sField As String
            Dim nFieldDropDownIndex As Integer
            sField = "[" & drpBaseTables.SelectedValue & "].[" & drpBaseFields.Items(nFieldCount).Text & "]"
            drpSelectedFields2.Items.Add(sField)
            nFieldDropDownIndex = drpSelectedFields2.Items.IndexOf(drpSelectedFields2.Items.FindByText(sField))
            drpSelectedFields2.Items(nFieldDropDownIndex).Value = "[" & drpBaseTables.SelectedValue & "].[" & drpBaseFields.Items(nFieldCount).Value & "]"
            drpCriteria.Items.Add(sField)
            drpSortField2.Items.Add(sField)
        Next
        Session("BaseTable") = drpBaseTables.SelectedValue

    End Sub

    Private Sub btnRemoveAllFields_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveAllFields.Click
        drpSelectedFields2.Items.Clear()
        drpCriteria.Items.Clear()
        drpSortField2.Items.Clear()
        txtCriteriaBox.Text = Nothing 'Empty Text Box
    End Sub

    Private Sub btnCancel2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel2.Click


        ' Only table mode has anything to restore. In lookup mode the click does nothing.
        Select Case Session("Mode")
            Case "TABLE_MODE"
                lblNumRecs.Visible = True
                lblMode.Visible = True
                DataGrid1.Visible = True
                btnFirstRec.Visible = True
                btnPrevRec.Visible = True
                btnNextRec.Visible = True
                btnLastRec.Visible = True
                btnSetup.Visible = True
                btnAddNew.Visible = False
                Datagrid2.Visible = False 'Looking at one record
                btnGrid.Visible = False
                btnCancel2.Visible = False
                PlaceHolder1.Visible = False

                lblNumRecs.Style.Add("LEFT", "10px")
                lblNumRecs.Style.Add("TOP", "0px")
                lblMode.Style.Add("LEFT", "150px")
                lblMode.Style.Add("TOP", "0px")
                btnAddNew.Text = "New Record"
                btnAddNew.Style.Add("LEFT", "70px")
                btnAddNew.Style.Add("TOP", "24px")
                ' The new-record button is hidden above and then shown again after it is
                ' repositioned, so it ends up visible with its first-stage caption.
                btnAddNew.Visible = True
                Session("Operation") = Nothing
            Case "LOOKUP_MODE"
        End Select
    End Sub

    
    Private Sub drpLookupList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles drpLookupList.SelectedIndexChanged
        ' Loads the chosen lookup, then refreshes the confirm prompts to match its name.
        LoadSQL()
        GetLookupFileName()

    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click

    End Sub

    ''' <summary>
    ''' Deletes the .sql file for the current lookup name, removes that name from the list and puts
    ''' the next selected name in the text box. It then rewrites the list file and loads that
    ''' lookup. A delete error is only alerted, and the name is still removed.
    ''' </summary>
    Public Sub btnDelete_onclick(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click


        Dim sLookupFile As String = MapLookupFile(txtLookupList.Text & ".sql")
        If File.Exists(sLookupFile) Then
            Try
                File.Delete(sLookupFile)
            Catch ex As Exception
                Response.Write("<script>alert('ERROR:" & ex.Message & "')</script>'")
            End Try
        End If
        drpLookupList.Items.Remove(drpLookupList.SelectedValue)
        txtLookupList.Text = drpLookupList.SelectedValue
        SaveLookUpFiles()
        LoadSQL()

    End Sub

    Private Sub GetLookupFileName()
        Dim sFilename As String
        sFilename = Server.MapPath(txtLookupList.Text & ".sql")
        Dim sTruncFN As String
        ' Only the part after the last backslash is shown. For example, "C:\site\Sales.sql" shows
        ' as "Sales.sql".
        sTruncFN = sFilename.Substring(sFilename.LastIndexOf("\") + 1)
        ' The confirm result is returned, so choosing Cancel stops the postback.
        btnExecute.Attributes.Add("onclick", "return confirm(" & "'Overwrite " & """" & sTruncFN & """" & "?');")
        btnDelete.Attributes.Add("onclick", "return confirm(" & "'Delete " & """" & sTruncFN & """" & "?');")
    End Sub

    Private Sub txtLookupList_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLookupList.TextChanged
        GetLookupFileName()
    End Sub

    ''' <summary>
    ''' Builds one condition and appends it to the criteria box, joined by the AND/OR chosen in
    ''' drpANDOD. Single quotes in the entered text are doubled. For example, the field
    ''' [Orders].[Name] with "Begins with" and O'B gives [Orders].[Name] LIKE 'O''B%'. An operator
    ''' index outside 0–3 appends only the field name.
    ''' </summary>
    Private Sub btnCriteria_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCriteria.Click
        Dim objCriteria As Object
        objCriteria = drpCriteria.SelectedValue
        Dim sbCriteria As New StringBuilder(txtCriteria2.Text)
        sbCriteria.Replace("'", "''")
        Select Case drpOperator2.SelectedIndex
            Case 0 '=
                objCriteria += " = '" & sbCriteria.ToString & "'"
            Case 1 'Begins with
                objCriteria += " LIKE '" & sbCriteria.ToString & "%'"
            Case 2 'Ends with
                objCriteria += " LIKE '%" & sbCriteria.ToString & "'"
            Case 3 'Contains
                objCriteria += " LIKE '%" & sbCriteria.ToString & "%'"
        End Select
        If txtCriteriaBox.Text = "" Then
            txtCriteriaBox.Text = objCriteria
        Else
            txtCriteriaBox.Text += " " & drpANDOD.SelectedValue & objCriteria
        End If

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        txtCriteriaBox.Text = Nothing 'Empty Text Box
    End Sub


    Private Sub btnExecute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExecute.Click

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
