Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Public Class FILE_IO
    Inherits System.Web.UI.Page
    Private sConfigFile = Server.MapPath("MobileWebDB_SQLServer.cfg")
    Private sInitConfigFile = Server.MapPath("MobileWebDB_SQLServer_Init.cfg")
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Private sTablesFields, sSFld, sSvr As String
    Private sDB, sUser, sPWD, sFld, sM, sCrit, sQ As String
    Private sTable, sSort, sCrits As String
    Private nRP, nOp As Integer
    Private bHID, bNoFltr, bShowPrim As Boolean

    Private Function sSetMode(ByVal sMode As String)
        Dim sSaveArray As New ArrayList
        If File.Exists(sConfigFile) Then
            Dim objStreamReader As StreamReader = File.OpenText(sConfigFile)
            Dim sLineString As String
            Dim objStreamWriter As StreamWriter
            Dim nConfigArrayCount As Integer
            sLineString = objStreamReader.ReadLine
            sSaveArray.Add(sLineString)
            While objStreamReader.Peek <> -1
                sLineString = objStreamReader.ReadLine
                sSaveArray.Add(sLineString)
            End While
            objStreamReader.Close()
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
        Dim objStreamReader As StreamReader
        Dim sLineString As String

        If File.Exists(sConfigFile) Then
            Try
                objStreamReader = File.OpenText(sConfigFile)
                ' Read each line from the file.
                sM = objStreamReader.ReadLine
                sSvr = objStreamReader.ReadLine
                sDB = objStreamReader.ReadLine
                sUser = objStreamReader.ReadLine
                sPWD = objStreamReader.ReadLine
                bShowPrim = objStreamReader.ReadLine
                bNoFltr = objStreamReader.ReadLine
                sTable = objStreamReader.ReadLine
                sFld = objStreamReader.ReadLine
                sSFld = objStreamReader.ReadLine
                nOp = objStreamReader.ReadLine
                sCrit = objStreamReader.ReadLine
                sCrits = objStreamReader.ReadLine
                sSort = objStreamReader.ReadLine
                sQ = objStreamReader.ReadLine
                nRP = objStreamReader.ReadLine
                sLineString = "workstation id=" & sSvr & ";packet size=4096;user id=" & sUser & _
                    ";password=" & sPWD & ";data source=" & sSvr & _
                    ";persist security info=False;initial catalog=" & sDB
            Catch ex As InvalidCastException
                Throw New System.Data.StrongTypingException(ex.ToString, ex)
            Finally
                If Not objStreamReader Is Nothing Then objStreamReader.Close()
            End Try

            sLoad_File = sLineString
        Else
            sLoad_File = ""
        End If
    End Function
    Public WriteOnly Property SWITCHMODE() As String
        Set(ByVal Value As String)
            sSetMode(Value)
        End Set
    End Property

    Public ReadOnly Property MODE() As String
        Get
            MODE = sM
        End Get
    End Property

    Public ReadOnly Property CONNECTSTRING() As String
        Get
            CONNECTSTRING = sLoad_File()
        End Get
    End Property


    Public ReadOnly Property HIDEID() As String
        Get
            HIDEID = bHID
        End Get
    End Property

    Public ReadOnly Property SELECTEDFIELD() As String
        Get
            SELECTEDFIELD = sSFld
        End Get
    End Property


    Public ReadOnly Property RECSPERPAGE() As String
        Get
            RECSPERPAGE = nRP
        End Get
    End Property
    Public ReadOnly Property CONFIGFILENAME() As String
        Get
            CONFIGFILENAME = sConfigFile
        End Get

    End Property
    Public ReadOnly Property SERVERNAME() As String
        Get
            SERVERNAME = sSvr
        End Get
    End Property

    Public ReadOnly Property DATABASENAME() As String
        Get
            DATABASENAME = sDB
        End Get
    End Property

    Public ReadOnly Property USERNAME() As String
        Get
            USERNAME = sUser
        End Get
    End Property

    Public ReadOnly Property PASSWORD() As String
        Get
            PASSWORD = sPWD
        End Get
    End Property


    Public ReadOnly Property SHOWPRIMARY() As Boolean
        Get
            Return bShowPrim
        End Get
    End Property


    Public ReadOnly Property NOFILTER() As Boolean
        Get
            Return bNoFltr
        End Get
    End Property


    Public ReadOnly Property TABLENAME() As String
        Get
            TABLENAME = sTable
        End Get
    End Property

    Public ReadOnly Property FIELDNAME() As String
        Get
            FIELDNAME = sFld
        End Get
    End Property
    Public ReadOnly Property SORTFIELD() As String
        Get
            SORTFIELD = sSort
        End Get
    End Property

    Public ReadOnly Property [OPERATOR]() As Integer
        Get
            [OPERATOR] = nOp
        End Get
    End Property

    Public ReadOnly Property CRITERIA() As String
        Get
            CRITERIA = sCrit
        End Get
    End Property

    Public ReadOnly Property CRITERIASTRING() As String
        Get
            CRITERIASTRING = sCrits
        End Get
    End Property

    Public ReadOnly Property SQL() As String
        Get
            SQL = sQ
        End Get
    End Property
End Class
