' Stand-in for the SQLOLEDB provider's OleDbConnection, which Mono does not implement and which is
' Windows-only. Compiled into SQLServer.dll, where these types take precedence over Mono's. It opens the
' same server, database and login over System.Data.SqlClient and answers the OLE DB schema rowsets the
' page asks for (Tables, Columns, Primary_Keys) from the server's INFORMATION_SCHEMA views.
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Columns As New Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Primary_Keys As New Guid("c8b5222c-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Public Class OleDbConnection
        Private ReadOnly oSql As New SqlConnection

        Public Property ConnectionString As String

        ' Opens the server named in the connection string; a refused login or database throws, as the provider's does.
        Public Sub Open()
            Dim oBuilder As New DbConnectionStringBuilder
            oBuilder.ConnectionString = ConnectionString
            oBuilder.Remove("Provider")
            oSql.ConnectionString = oBuilder.ConnectionString
            oSql.Open()
        End Sub

        Public Sub Close()
            oSql.Close()
        End Sub

        ' The schema rowsets with their OLE DB columns in their documented order; a Nothing restriction matches all.
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Dim sSQL As String
            Dim sNames As String()
            If schema = OleDbSchemaGuid.Tables Then
                sSQL = "SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, CASE TABLE_TYPE WHEN 'BASE TABLE' THEN 'TABLE' ELSE TABLE_TYPE END AS TABLE_TYPE" &
                    " FROM INFORMATION_SCHEMA.TABLES WHERE (@p0 IS NULL OR TABLE_CATALOG = @p0) AND (@p1 IS NULL OR TABLE_SCHEMA = @p1)" &
                    " AND (@p2 IS NULL OR TABLE_NAME = @p2) AND (@p3 IS NULL OR TABLE_TYPE = CASE @p3 WHEN 'TABLE' THEN 'BASE TABLE' ELSE @p3 END)" &
                    " ORDER BY TABLE_NAME"
                sNames = {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE", "TABLE_GUID", "DESCRIPTION", "TABLE_PROPID", "DATE_CREATED", "DATE_MODIFIED"}
            ElseIf schema = OleDbSchemaGuid.Columns Then
                sSQL = "SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH" &
                    " FROM INFORMATION_SCHEMA.COLUMNS WHERE (@p0 IS NULL OR TABLE_CATALOG = @p0) AND (@p1 IS NULL OR TABLE_SCHEMA = @p1)" &
                    " AND (@p2 IS NULL OR TABLE_NAME = @p2) AND (@p3 IS NULL OR COLUMN_NAME = @p3) ORDER BY TABLE_NAME, ORDINAL_POSITION"
                sNames = {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME", "COLUMN_GUID", "COLUMN_PROPID", "ORDINAL_POSITION",
                    "COLUMN_HASDEFAULT", "COLUMN_DEFAULT", "COLUMN_FLAGS", "IS_NULLABLE", "DATA_TYPE", "TYPE_GUID", "CHARACTER_MAXIMUM_LENGTH"}
            ElseIf schema = OleDbSchemaGuid.Primary_Keys Then
                sSQL = "SELECT c.TABLE_CATALOG, c.TABLE_SCHEMA, c.TABLE_NAME, k.COLUMN_NAME, k.ORDINAL_POSITION AS ORDINAL, c.CONSTRAINT_NAME AS PK_NAME" &
                    " FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS c JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE k" &
                    " ON k.CONSTRAINT_NAME = c.CONSTRAINT_NAME AND k.TABLE_NAME = c.TABLE_NAME" &
                    " WHERE c.CONSTRAINT_TYPE = 'PRIMARY KEY' AND (@p0 IS NULL OR c.TABLE_CATALOG = @p0) AND (@p1 IS NULL OR c.TABLE_SCHEMA = @p1)" &
                    " AND (@p2 IS NULL OR c.TABLE_NAME = @p2) ORDER BY c.TABLE_NAME, k.ORDINAL_POSITION"
                sNames = {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME", "COLUMN_GUID", "COLUMN_PROPID", "ORDINAL", "PK_NAME"}
            Else
                Throw New ArgumentException("Schema rowset not supported: " & schema.ToString())
            End If

            Dim oCmd As New SqlCommand(sSQL, oSql)
            For i As Integer = 0 To 3
                Dim oValue As Object = DBNull.Value
                ' A restriction is matched as it is given: a bracketed name ([Customers]) matches no table, as with the provider.
                If restrictions IsNot Nothing AndAlso i < restrictions.Length AndAlso restrictions(i) IsNot Nothing Then oValue = restrictions(i).ToString()
                oCmd.Parameters.Add("@p" & i, SqlDbType.NVarChar, 128).Value = oValue
            Next

            Dim dt As New DataTable(schema.ToString())
            For Each sName As String In sNames
                dt.Columns.Add(sName, GetType(Object))
            Next
            If dt.Columns.Contains("DATA_TYPE") Then dt.Columns("DATA_TYPE").DataType = GetType(Integer)
            Using dr As SqlDataReader = oCmd.ExecuteReader()
                While dr.Read()
                    Dim row As DataRow = dt.NewRow()
                    For i As Integer = 0 To dr.FieldCount - 1
                        If dr.GetName(i) = "DATA_TYPE" Then
                            row("DATA_TYPE") = OleDbTypeOf(dr.GetString(i))
                        Else
                            row(dr.GetName(i)) = dr.GetValue(i)
                        End If
                    Next
                    dt.Rows.Add(row)
                End While
            End Using
            Return dt
        End Function

        ' The OleDbType the provider gives each of SQL Server's types (its DBTYPE value).
        Private Shared Function OleDbTypeOf(ByVal sType As String) As Integer
            Select Case sType.ToLowerInvariant()
                Case "smallint" : Return OleDbType.SmallInt
                Case "int" : Return OleDbType.Integer
                Case "real" : Return OleDbType.Single
                Case "float" : Return OleDbType.Double
                Case "money", "smallmoney" : Return OleDbType.Currency
                Case "bit" : Return OleDbType.Boolean
                Case "sql_variant" : Return OleDbType.Variant
                Case "tinyint" : Return OleDbType.UnsignedTinyInt
                Case "bigint" : Return OleDbType.BigInt
                Case "uniqueidentifier" : Return OleDbType.Guid
                Case "binary", "varbinary", "image", "timestamp" : Return OleDbType.Binary
                Case "char", "varchar", "text" : Return OleDbType.Char
                Case "nchar", "nvarchar", "ntext" : Return OleDbType.WChar
                Case "decimal", "numeric" : Return OleDbType.Decimal
                Case "datetime", "smalldatetime" : Return OleDbType.DBTimeStamp
                Case Else : Return OleDbType.Variant
            End Select
        End Function
    End Class

End Namespace
