Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Public Class FILE_IO
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Both paths are resolved against the page's own folder by Server.MapPath; the main file holds
    ''' one setting per line in the fixed order that sLoad_File reads back.
    ''' </summary>
    Private sConfigFile = Server.MapPath("MobileWebDB_SQLServer.cfg")
    Private sInitConfigFile = Server.MapPath("MobileWebDB_SQLServer_Init.cfg")
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Private sSelectedField, sServerName As String
    Private sDatabaseName, sUserName, sPassword, sFieldName, sMode, sCriteria, sSQL As String
    Private sTableName, sSortField, sCriteriaString As String
    Private nRecsPerPage, nOperator As Integer
    Private bHideID, bNoFilter, bShowPrimary As Boolean

    ''' <summary>
    ''' Rewrites the config file so that its first line is sMode and every later line stays
    ''' unchanged. The whole file is read into memory first, and the copy loop starts at index 1 so
    ''' the old first line is dropped. For example, lines "0", "srv", "db" with sMode "2" become
    ''' "2", "srv", "db". If the file is missing, an HttpException naming the quoted path is thrown.
    ''' </summary>
    Private Function SetMode(ByVal sMode As String)
        Dim sSaveArray As New ArrayList
        If File.Exists(sConfigFile) Then
            Dim objStreamReader As StreamReader = File.OpenText(sConfigFile)
            Dim sLineString As String
            Dim objStreamWriter As StreamWriter
            Dim nConfigArrayCount As Integer
            sLineString = objStreamReader.ReadLine
            sSaveArray.Add(sLineString)
            ' Peek returns -1 at the end of the stream, so the loop stops after the last line.
            While objStreamReader.Peek <> -1
                sLineString = objStreamReader.ReadLine
                sSaveArray.Add(sLineString)
            End While
            objStreamReader.Close()
            ' The reader has to be closed before File.CreateText truncates the same file.
            objStreamWriter = File.CreateText(sConfigFile)
            ' Write 0 for master mode, 1 for table mode, 2 for look-up mode.
            objStreamWriter.WriteLine(sMode)
            For nConfigArrayCount = 1 To sSaveArray.Count - 1
                objStreamWriter.WriteLine(sSaveArray.Item(nConfigArrayCount))
            Next
            objStreamWriter.Close()
        Else
            Throw New HttpException(Chr(34) & sConfigFile & Chr(34) & " does not exist!")
        End If

    End Function


    ' Load all necessary file and database parameters from the configuration file.
    Private Function sLoad_File() As String
        ' The lines are read in this order: mode, server, database, user, password, show-primary
        ' flag, no-filter flag, table, field, selected field, operator, criteria, criteria string,
        ' sort field, SQL, records per page. The result is a SQL Server connection string that
        ' uses the server name as both workstation id and data source. It returns "" when the file
        ' is absent.
        Dim objStreamReader As StreamReader
        Dim sLineString As String

        If File.Exists(sConfigFile) Then
            Try
                objStreamReader = File.OpenText(sConfigFile)
                ' Read each line from the file.
                sMode = objStreamReader.ReadLine
                sServerName = objStreamReader.ReadLine
                sDatabaseName = objStreamReader.ReadLine
                sUserName = objStreamReader.ReadLine
                sPassword = objStreamReader.ReadLine
                ' Boolean and Integer fields take their line through implicit conversion, so text
                ' such as "True" or "5" is accepted, while an unconvertible line raises
                ' InvalidCastException, which is rethrown as StrongTypingException.
                bShowPrimary = objStreamReader.ReadLine
                bNoFilter = objStreamReader.ReadLine
                sTableName = objStreamReader.ReadLine
                sFieldName = objStreamReader.ReadLine
                sSelectedField = objStreamReader.ReadLine
                nOperator = objStreamReader.ReadLine
                sCriteria = objStreamReader.ReadLine
                sCriteriaString = objStreamReader.ReadLine
                sSortField = objStreamReader.ReadLine
                sSQL = objStreamReader.ReadLine
                nRecsPerPage = objStreamReader.ReadLine
                sLineString = "workstation id=" & sServerName & ";packet size=4096;user id=" & sUserName & _
                    ";password=" & sPassword & ";data source=" & sServerName & _
                    ";persist security info=False;initial catalog=" & sDatabaseName
            Catch ex As InvalidCastException
                Throw New System.Data.StrongTypingException(ex.ToString, ex)
            Finally
                ' The reader is closed whether the reads succeeded or threw.
                If Not objStreamReader Is Nothing Then objStreamReader.Close()
            End Try

            sLoad_File = sLineString
        Else
            sLoad_File = ""
        End If
    End Function
    ''' <summary>
    ''' Setting this only rewrites the file's first line through SetMode; MODE keeps its old value
    ''' until sLoad_File runs again.
    ''' </summary>
    Public WriteOnly Property SWITCHMODE() As String
        Set(ByVal Value As String)
            SetMode(Value)
        End Set
    End Property

    ''' <summary>
    ''' sMode holds whatever the last sLoad_File call read, and it is Nothing before any call.
    ''' </summary>
    Public ReadOnly Property MODE() As String
        Get
            MODE = sMode
        End Get
    End Property

    Public ReadOnly Property CONNECTSTRING() As String
        Get
            ' Every read of this property reopens and reparses the file, which refreshes the
            ' backing fields of the other properties as a side effect, so read it before them.
            CONNECTSTRING = sLoad_File()
        End Get
    End Property


    Public ReadOnly Property HIDEID() As String
        Get
            HIDEID = bHideID
        End Get
    End Property

    Public ReadOnly Property SELECTEDFIELD() As String
        Get
            SELECTEDFIELD = sSelectedField
        End Get
    End Property


    Public ReadOnly Property RECSPERPAGE() As String
        Get
            ' The Integer field is returned as its text form because the property is typed String.
            RECSPERPAGE = nRecsPerPage
        End Get
    End Property
    Public ReadOnly Property CONFIGFILENAME() As String
        Get
            CONFIGFILENAME = sConfigFile
        End Get

    End Property
    Public ReadOnly Property SERVERNAME() As String
        Get
            SERVERNAME = sServerName
        End Get
    End Property

    Public ReadOnly Property DATABASENAME() As String
        Get
            DATABASENAME = sDatabaseName
        End Get
    End Property

    Public ReadOnly Property USERNAME() As String
        Get
            USERNAME = sUserName
        End Get
    End Property

    Public ReadOnly Property PASSWORD() As String
        Get
            PASSWORD = sPassword
        End Get
    End Property


    Public ReadOnly Property SHOWPRIMARY() As Boolean
        Get
            Return bShowPrimary
        End Get
    End Property


    Public ReadOnly Property NOFILTER() As Boolean
        Get
            Return bNoFilter
        End Get
    End Property


    Public ReadOnly Property TABLENAME() As String
        Get
            TABLENAME = sTableName
        End Get
    End Property

    Public ReadOnly Property FIELDNAME() As String
        Get
            FIELDNAME = sFieldName
        End Get
    End Property
    Public ReadOnly Property SORTFIELD() As String
        Get
            SORTFIELD = sSortField
        End Get
    End Property

    ''' <summary>
    ''' The brackets allow the keyword Operator to be used as the property name.
    ''' </summary>
    Public ReadOnly Property [OPERATOR]() As Integer
        Get
            [OPERATOR] = nOperator
        End Get
    End Property

    Public ReadOnly Property CRITERIA() As String
        Get
            CRITERIA = sCriteria
        End Get
    End Property

    Public ReadOnly Property CRITERIASTRING() As String
        Get
            CRITERIASTRING = sCriteriaString
        End Get
    End Property

    Public ReadOnly Property SQL() As String
        Get
            SQL = sSQL
        End Get
    End Property
End Class
