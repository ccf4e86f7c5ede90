Imports System.DirectoryServices, System.Text
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports CMSTCOM
Imports System.Security.Cryptography
Imports System.IO
Imports System.Data


''' <summary>
''' Groups the directory application's helpers as nested classes: SQL access and settings, registry
''' settings, extension status, Active Directory login, colours, encryption, logging and
''' translations. It also holds the shared helpers that turn URL query strings into SQL conditions.
''' </summary>
Public Class UnifiedDirectory
    ''' <summary>
    ''' Dial-link template; its $$DESTINATION$$ token uses the same $$...$$ placeholder style as the
    ''' DepartmentFieldFormat default, and nothing in this class fills it.
    ''' </summary>
    Public Const Click2CallString As String = "CALLTO://$$DESTINATION$$"

    ''' <summary>
    ''' Turns a query string into an AND-joined SQL condition, e.g.
    ''' "?Department=Sales%20EU&amp;City=Rome" gives "[Department]='Sales EU' AND [City]='Rome'". It
    ''' reverses DirectoryTree.Parameters(URL), which escapes each name and value. Unescaping runs
    ''' after the split on &amp; and =, so an escaped %26 or %3D stays a literal character. With no
    ''' usable pair the result is "".
    ''' </summary>
    Public Shared Function ConvertURLQuerytoSQL(ByVal URL As String) As String
        Dim Pair As String
        Dim Pairs() As String
        Dim AUX() As String
        Dim SQL As String = ""
        ' Drops the leading "?" so the first name is not read as "?Department".
        If URL.StartsWith("?") Then URL = URL.Remove(0, 1)
        Pairs = URL.Split("&"c)
        For Each Pair In Pairs
            AUX = Pair.Split("="c)
            ' Skips a segment with no "=", such as the empty one made by "&&" or a trailing "&".
            ' For "a=b=c" only "b" is used, giving [a]='b'.
            If AUX.Length < 2 Then Continue For
            ' The name is bracket-quoted and the value quoted as text. " AND " goes only between
            ' pairs, never before the first.
            SQL = SQL & IIf(SQL = "", "", " AND ") & QuoteSQLName(Uri.UnescapeDataString(AUX(0))) & "=" & QuoteSQLText(Uri.UnescapeDataString(AUX(1)))
        Next
        Return SQL
    End Function
    ''' <summary>
    ''' Wraps a column name in brackets after trimming, doubling any "]" inside: "Dept]X" becomes
    ''' "[Dept]]X]". Nothing becomes "[]".
    ''' </summary>
    Private Shared Function QuoteSQLName(ByVal Name As String) As String
        Return "[" & If(Name, "").Trim.Replace("]", "]]") & "]"
    End Function
    ''' <summary>
    ''' Wraps text in single quotes, doubling embedded quotes: "O'Neil" becomes 'O''Neil'. Nothing
    ''' becomes ''.
    ''' </summary>
    Private Shared Function QuoteSQLText(ByVal Value As String) As String
        Return "'" & If(Value, "").Replace("'", "''") & "'"
    End Function
    ''' <summary>
    ''' Returns DefaultValue for DBNull, for Nothing (Convert.ToString gives "") and for any value
    ''' whose text is empty. Otherwise returns the value's own text.
    ''' </summary>
    Public Shared Function FormatSQLValue(ByVal D As Object, Optional ByVal DefaultValue As String = "-") As String
        If IsDBNull(D) Then Return DefaultValue
        If Convert.ToString(D) = "" Then Return DefaultValue
        Return D.ToString
    End Function
    ''' <summary>
    ''' Strips a domain prefix and upper-cases the rest: "CORP\jdoe" gives "JDOE". With no backslash
    ''' the loop ends with i = 0, so the whole name is returned. An empty name gives "", and Nothing
    ''' is not accepted.
    ''' </summary>
    Public Shared Function GetLoginName(ByVal LoginName As String) As String
        Dim i As Integer
        For i = LoginName.Length To 1 Step -1
            If Mid(LoginName, i, 1) = "\" Then Exit For
        Next
        Return Mid(LoginName, i + 1).ToUpper
    End Function

    ''' <summary>
    ''' Gives read-only access to the application's registry key under HKLM.
    ''' </summary>
    Public Class Reg
        ''' <summary>
        ''' Each read opens a new handle, because the Nothing test is on a local that was just set.
        ''' It returns Nothing when the key is missing or cannot be opened, so callers that use the
        ''' result directly end up in their own error handling.
        ''' </summary>
        Public ReadOnly Property b() As Microsoft.Win32.RegistryKey
            Get
                Dim _R As Microsoft.Win32.RegistryKey = Nothing
                If _R Is Nothing Then
                    Try
                        _R = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Soldaria\TeamView\UnifiedDirectory", False)
                    Catch ex As Exception
                    End Try
                End If
                Return _R
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Wraps the COM status object in shared state that every caller sees. Replies arrive through
    ''' the StatusStation event and are cached in _Items by station. GetStatus sends a request and
    ''' then reads that cache, so its answer is whatever reply has arrived by then.
    ''' </summary>
    Public Class StatusServer
        ''' <summary>
        ''' Stored in the registry as an integer under PBXType. AVAYA_ACM and AVAYA_AURA share the
        ''' value 5, so a stored 5 matches both.
        ''' </summary>
        Public Enum PBXTYPES As Integer
            CISCO = 1
            AVAYA_IPO = 2
            ALCATEL_OXO = 3
            INNOVAPHONE = 4
            AVAYA_ACM = 5
            AVAYA_AURA = 5
        End Enum
        ''' <summary>
        ''' Because the field is declared WithEvents, each assignment to _S moves the StatusStation
        ''' handler onto the new object.
        ''' </summary>
        Private Shared WithEvents _S As CMSTCOM.CCMSTAT
        ''' <summary>
        ''' Holds the last reply per station, keyed by the station string. VB Collection keys
        ''' compare without regard to case.
        ''' </summary>
        Private Shared _Items As New Microsoft.VisualBasic.Collection
        Private Shared _Reg As Microsoft.Win32.RegistryKey = Nothing

        ''' <summary>
        ''' Creating any instance replaces the shared COM object for all callers, and with it the
        ''' event source.
        ''' </summary>
        Public Sub New()
            If _Reg Is Nothing Then
                Try
                    _Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Soldaria\TeamView\UnifiedDirectory", False)
                Catch ex As Exception
                End Try
            End If
            Dim u As New System.Guid("73656500-2A93-4A28-A296-E0B4DC690474")
            _S = System.Activator.CreateInstance(Type.GetTypeFromCLSID(u))
        End Sub
        ''' <summary>
        ''' Expects _S to exist; it connects to the server named in the registry only when not
        ''' already connected.
        ''' </summary>
        Public Shared Sub Connect()
            If _S.Connected Then Exit Sub
            _S.Connect(StatusServer)
        End Sub
        ''' <summary>
        ''' Reads the server name from the registry on every call. A missing key or value yields
        ''' DefaultValue, which is "" by default, and an empty result makes GetStatus return Nothing
        ''' without touching COM.
        ''' </summary>
        Public Shared ReadOnly Property StatusServer(Optional ByVal DefaultValue As String = "") As String
            Get
                Try
                    Dim R As Microsoft.Win32.RegistryKey
                    Dim Q As String = ""
                    R = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Soldaria\TeamView\UnifiedDirectory", False)
                    Q = R.GetValue("StatusServer", DefaultValue)
                    R.Close()
                    Return Q
                Catch ex As Exception
                    Return DefaultValue
                End Try
            End Get
        End Property
        ''' <summary>
        ''' The getter converts the stored value with CInt, so a missing key or non-numeric text
        ''' falls back to DefaultValue (AVAYA_ACM, 5). The setter needs write access to HKLM, and
        ''' any failure to write is silently ignored.
        ''' </summary>
        Public Shared Property PBXType(Optional ByVal DefaultValue As PBXTYPES = PBXTYPES.AVAYA_ACM) As PBXTYPES
            Get
                Try
                    Dim R As Microsoft.Win32.RegistryKey
                    Dim Q As String = ""
                    R = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Soldaria\TeamView\UnifiedDirectory", False)
                    Q = R.GetValue("PBXType", DefaultValue)
                    R.Close()
                    Return CInt(Q)
                Catch ex As Exception
                    Return DefaultValue
                End Try
            End Get
            Set(ByVal value As PBXTYPES)
                Try
                    Dim R As Microsoft.Win32.RegistryKey
                    R = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Soldaria\TeamView\UnifiedDirectory", True)
                    R.SetValue("PBXType", CInt(value))
                    R.Close()
                Catch ex As Exception
                End Try
            End Set
        End Property
        ''' <summary>
        ''' Returns the cached station object after requesting a fresh status, or Nothing for a
        ''' blank extension, a missing server name or any error. A first request for an extension
        ''' can return Nothing if its reply has not yet come through the event.
        ''' </summary>
        Public Shared Function GetStatus(ByVal Extension As String) As CMSTCOM.CSTSTATION
            Try
                If Extension Is Nothing Then Return Nothing
                If Trim(Extension).Length = 0 Then Return Nothing
                If StatusServer = "" Then Return Nothing
                ' _S can be Nothing after Connected dropped it on an error, so it is recreated
                ' here.
                If _S Is Nothing Then
                    Dim u As New System.Guid("73656500-2A93-4A28-A296-E0B4DC690474")
                    _S = System.Activator.CreateInstance(Type.GetTypeFromCLSID(u))
                End If
                If Not _S.Connected Then Connect()
                If _S.Connected Then
                    ' The reply is delivered through _S_StatusStation, which fills _Items.
                    _S.GetStatus(Extension)
                End If
                If _Items.Contains(Extension) Then
                    Return CType(_Items.Item(Extension), CMSTCOM.CSTSTATION)
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Reading this property can connect as a side effect. On any exception it discards the COM
        ''' object, so the next call here or in GetStatus recreates it.
        ''' </summary>
        Public Shared ReadOnly Property Connected() As Boolean
            Get
                Try
                    If _S Is Nothing Then
                        Dim u As New System.Guid("73656500-2A93-4A28-A296-E0B4DC690474")
                        _S = System.Activator.CreateInstance(Type.GetTypeFromCLSID(u))
                    End If
                    If _S.Connected Then Return True
                    _S.Connect(StatusServer)
                    Return _S.Connected
                Catch ex As Exception
                    _S = Nothing
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Replaces any cached entry for the station before adding, because Collection.Add throws
        ''' on an existing key; the newest reply always wins.
        ''' </summary>
        Private Shared Sub _S_StatusStation(ByVal Station As CMSTCOM.CSTSTATION) Handles _S.StatusStation
            Try
                If _Items.Contains(Station.Station) Then _Items.Remove(Station.Station)
                _Items.Add(Station, Station.Station)
            Catch ex As Exception
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Wraps one SqlConnection per instance and the name/value settings table EM_T_SYSTEMCONFIG.
    ''' The settings are exposed through the default property, so Me("Name", "Default") reads a
    ''' setting and assigning to it writes one. The typed properties further down are built on that
    ''' default property.
    ''' </summary>
    Public Class SQL
        Private _C As SqlConnection = Nothing
        Private _ConnectionString As String = ""
        ''' <summary>
        ''' Returns Nothing after Disconnect has cleared _C, or when reopening fails. Otherwise it
        ''' hands back the open connection.
        ''' </summary>
        Public ReadOnly Property getConnection() As SqlConnection
            Get
                Try
                    If _C Is Nothing Then Return Nothing
                    If _C.State <> ConnectionState.Open Then
                        If Not Connect() Then Return Nothing
                    End If
                    Return _C
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Only stores the string, adding a 15-second timeout and a minimum pool size; nothing
        ''' opens until Connect.
        ''' </summary>
        Public Sub New(ByVal ConnectionString As String)
            _C = New SqlConnection
            _ConnectionString = ConnectionString & ";connection timeout=15;Min Pool Size=50"
        End Sub
        ''' <summary>
        ''' _ConnectionString stays "" until Connect is given a string.
        ''' </summary>
        Public Sub New()
            _C = New SqlConnection
        End Sub
        ''' <summary>
        ''' Rebuilds and opens the connection only when its state is Closed; in any other state that
        ''' is not Open, such as Broken, it returns False. A non-empty argument replaces the stored
        ''' string, with its own timeout and pool suffix instead of the constructor's.
        ''' </summary>
        Public Function Connect(Optional ByVal ConnectionString As String = "") As Boolean
            Try
                If _C Is Nothing Then
                    _C = New SqlConnection
                End If
                ' The old object is dropped and a new SqlConnection made, so any caller holding
                ' the previous object from getConnection keeps a closed one.
                If _C.State = ConnectionState.Closed Then
                    _C.Dispose()
                    _C.Close()
                    _C = Nothing
                    _C = New SqlConnection
                    If ConnectionString <> "" Then _ConnectionString = ConnectionString & ";connection timeout=15;Max Pool Size=500;pooling=True"
                    _C.ConnectionString = _ConnectionString
                    _C.Open()
                    ' Each successful open pauses the calling thread for 250 ms before the state
                    ' check.
                    System.Threading.Thread.Sleep(250)
                End If
                If _C.State = ConnectionState.Open Then Return True
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Setting _C to Nothing makes getConnection return Nothing. The settings and tree methods
        ''' still recover, because their first step calls Connect, which creates a fresh object.
        ''' </summary>
        Public Sub Disconnect()
            Try
                If _C Is Nothing Then Exit Sub
                If _C.State = ConnectionState.Closed Then Exit Sub
                _C.Close()
                _C = Nothing
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Getter: returns the Value of the first row whose Name matches, and DefaultValue when
        ''' there is no row, the value is DBNull, no connection can be opened or any error occurs.
        ''' Example: with no UD_DEPARTMENTTREE_SOURCE row, Me("UD_DEPARTMENTTREE_SOURCE", "SQL")
        ''' gives "SQL".
        ''' </summary>
        Default Public Property SystemConfigValue(ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
            Get
                Try
                    Dim ConfigValue As String
                    Dim CM As SqlCommand
                    Dim DR As SqlDataReader
                    ' The same three-step open sequence starts every query method here: create if
                    ' missing, open if not open, give up if still not open.
                    If _C Is Nothing Then Connect()
                    If _C.State <> ConnectionState.Open Then Connect()
                    If _C.State <> ConnectionState.Open Then Return DefaultValue
                    ConfigValue = DefaultValue
                    CM = New SqlCommand("", _C)
                    CM.CommandText = "SELECT Value FROM EM_T_SYSTEMCONFIG WHERE Name = @Name"
                    CM.Parameters.AddWithValue("@Name", If(Name, ""))
                    DR = CM.ExecuteReader()
                    ' Read is called before HasRows; HasRows is True as soon as the query found
                    ' any row, so DR("Value") refers to the first row.
                    DR.Read()
                    If DR.HasRows AndAlso Not IsDBNull(DR("Value")) Then
                        ConfigValue = DR("Value")
                    End If
                    DR.Close()
                    CM.Dispose()
                    Return ConfigValue
                Catch ex As Exception
                    Return DefaultValue
                End Try
            End Get
            Set(ByVal value As String)
                ' Setter does an upsert: a select decides between UPDATE and INSERT. The same
                ' command is reused, so @Name is already bound and only @Value is added. Nothing
                ' becomes "", and every error is swallowed.
                Try
                    Dim CM As SqlCommand
                    Dim DR As SqlDataReader
                    If _C Is Nothing Then Connect()
                    If _C.State <> ConnectionState.Open Then Connect()
                    If _C.State <> ConnectionState.Open Then Exit Property
                    CM = New SqlCommand("", _C)
                    CM.CommandText = "SELECT Value FROM EM_T_SYSTEMCONFIG WHERE Name = @Name"
                    CM.Parameters.AddWithValue("@Name", If(Name, ""))
                    DR = CM.ExecuteReader()
                    If Not DR.IsClosed Then
                        If DR.HasRows Then
                            DR.Close()
                            CM.CommandText = "UPDATE EM_T_SYSTEMCONFIG SET [Value] = @Value WHERE [NAME]=@Name"
                            CM.Parameters.AddWithValue("@Value", If(value, ""))
                        Else
                            DR.Close()
                            CM.CommandText = "INSERT INTO EM_T_SYSTEMCONFIG ([Name],[Value]) VALUES (@Name,@Value)"
                            CM.Parameters.AddWithValue("@Value", If(value, ""))
                        End If
                        CM.ExecuteNonQuery()
                    End If
                    CM.Dispose()
                Catch ex As Exception
                End Try
            End Set
        End Property
        ''' <summary>
        ''' True only when EM_T_USERS_ADFIELDS has a row whose FieldValue is the literal '(None)'
        ''' for the given instance. An error or a failed connection gives False.
        ''' </summary>
        Public ReadOnly Property LoadADFieldData(ByVal Instance As Integer) As Boolean
            Get
                Try
                    Dim CM As SqlCommand
                    Dim DR As SqlDataReader
                    Dim FoundNone As Boolean = False
                    If _C Is Nothing Then Connect()
                    If _C.State <> ConnectionState.Open Then Connect()
                    If _C.State <> ConnectionState.Open Then Return False
                    CM = New SqlCommand("", _C)
                    CM.CommandText = "SELECT FieldValue FROM EM_T_USERS_ADFIELDS WHERE Fieldvalue = '(None)' AND Instance = " & Instance
                    DR = CM.ExecuteReader()
                    DR.Read()
                    If DR.HasRows Then
                        FoundNone = True
                    End If
                    DR.Close()
                    CM.Dispose()
                    Return FoundNone
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Creates EM_T_USERS_ADFIELDS with an identity key. It has no error handling, so SQL
        ''' Server's error for an already existing table reaches the caller.
        ''' </summary>
        Public Sub UpdateDatabase()
            If _C Is Nothing Then Connect()
            If _C.State <> ConnectionState.Open Then Connect()
            If _C.State <> ConnectionState.Open Then Exit Sub
            Dim CM As SqlCommand
            CM = New SqlCommand("", _C)
            CM.CommandText = "CREATE TABLE [dbo].[EM_T_USERS_ADFIELDS]([UniqueID] [int] IDENTITY(1,1) NOT NULL,[Name] [varchar](50) NULL,[FieldValue] [varchar](50) NULL,[Instance] [int] NULL, CONSTRAINT [PK_EM_T_USERS_ADFIELDS] PRIMARY KEY CLUSTERED ([UniqueID] Asc)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]) ON [PRIMARY]"
            CM.ExecuteNonQuery()
            CM.Dispose()
        End Sub
        ''' <summary>
        ''' Splits a distinguished name in KeyData(0) on commas, drops the CN= and DC= parts and
        ''' reverses the rest so the top level comes first. "CN=Ann,OU=Sales,OU=EU,DC=corp,DC=local"
        ''' gives ["OU=EU","OU=Sales"]. Any error gives Nothing.
        ''' </summary>
        Private Function GetADValueList(ByVal KeyData) As List(Of String)
            Try
                Dim AUX() As String = KeyData(0).Split(",")
                Dim Element As String
                Dim List As New List(Of String)
                For Each Element In AUX
                    If Element.StartsWith("CN=") Then Continue For
                    If Element.StartsWith("DC=") Then Continue For
                    List.Add(Element)
                Next
                List.Reverse()
                Return List
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same as GetADValueList but also removes the "OU=" prefix, giving ["EU","Sales"]. The
        ''' Object elements suit DirectoryTree.Add(Elements, Names).
        ''' </summary>
        Private Function getADKeyList(ByVal KeyData) As List(Of Object)
            Try
                Dim AUX() As String = KeyData(0).Split(",")
                Dim Element As String
                Dim List As New List(Of Object)
                For Each Element In AUX
                    If Element.StartsWith("CN=") Then Continue For
                    If Element.StartsWith("DC=") Then Continue For
                    If Element.StartsWith("OU=") Then Element = Element.Substring(3)
                    List.Add(Element)
                Next
                List.Reverse()
                Return List
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' A tree of directory branches. Children are kept in a Collection keyed by their value,
        ''' and each node knows its parent. Parameters walks from a node up to the root to build the
        ''' filter that selects that branch.
        ''' </summary>
        Public Class DirectoryTree
            Public Enum ParameterType As Integer
                URL = 1
                SQL = 2
            End Enum
            Public _Value As String = ""
            Public _Field As String = ""
            Public _Nodes As Microsoft.VisualBasic.Collection
            Public _Parent As DirectoryTree = Nothing
            Public _ADField As String = ""
            Public _IsAD As Boolean = False
            ''' <summary>
            ''' Set only by the single-list Add. It makes an AD child add itself to a comma path
            ''' instead of a LIKE condition.
            ''' </summary>
            Public _FullPath As Boolean = False
            Public ReadOnly Property Parent() As DirectoryTree
                Get
                    Return _Parent
                End Get
            End Property
            Public Property Field() As String
                Get
                    Return _Field
                End Get
                Set(ByVal value As String)
                    _Field = value
                End Set
            End Property
            ''' <summary>
            ''' Shows an empty value as "(Unknown)". Parameters reads _Value directly, so such a
            ''' node still filters on "" rather than on the display text.
            ''' </summary>
            Public Property Value() As String
                Get
                    If _Value = "" Then Return "(Unknown)"
                    Return _Value
                End Get
                Set(ByVal value As String)
                    If IsDBNull(value) Then
                        _Value = ""
                    Else
                        _Value = value
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Returns a new list copy on every call, and Nothing (not an empty list) for a node
            ''' that never had children.
            ''' </summary>
            Public ReadOnly Property Nodes() As List(Of DirectoryTree)
                Get
                    If _Nodes Is Nothing Then Return Nothing
                    Dim t As DirectoryTree
                    Dim L As New List(Of DirectoryTree)
                    For Each t In _Nodes
                        L.Add(t)
                    Next
                    Return L
                End Get
            End Property
            ''' <summary>
            ''' URL form: the root gives "?", and each level below appends its escaped field=value,
            ''' e.g. "?Department=Sales&amp;Team=EU". The root's own field and value are never
            ''' included.
            ''' </summary>
            Public ReadOnly Property Parameters(Optional ByVal Type As ParameterType = ParameterType.URL) As String
                Get
                    If Type = ParameterType.URL Then
                        Dim Q As String = "?"
                        If Parent Is Nothing = False Then
                            Q = Parent.Parameters(ParameterType.URL)
                            Q = Q & IIf(Q = "?", "", "&") & Uri.EscapeDataString(_Field) & "=" & Uri.EscapeDataString(_Value)
                        End If
                        Return Q
                    End If
                    ' SQL form under a non-AD parent: "[Department]='Sales' AND [Team]='EU'".
                    ' Under an AD parent, a node with _FullPath builds a comma path of fields such
                    ' as "EU,Sales". A node without it yields only "DirectoryBranch LIKE '%EU%'",
                    ' discarding the parent's part.
                    Dim QS As String = ""
                    If Parent Is Nothing = False Then
                        If Parent._IsAD Then
                            QS = Parent.Parameters(Type)
                            If _FullPath Then
                                QS = QS & IIf(QS = "", "", ",") & _Field
                            Else
                                QS = _ADField & " LIKE " & QuoteSQLText("%" & _Field & "%")
                            End If
                        Else
                            QS = Parent.Parameters(Type)
                            QS = QS & IIf(QS = "", "", " AND ") & QuoteSQLName(_Field) & "=" & QuoteSQLText(_Value)
                        End If
                    End If
                    Return QS
                End Get
            End Property
            ''' <summary>
            ''' A node built with Parent Nothing is a root, and its Parameters is "?" or "".
            ''' </summary>
            Public Sub New(ByVal Value As String, ByVal Field As String, ByVal Parent As DirectoryTree, Optional ByVal IsAD As Boolean = False, Optional ByVal ADField As String = "")
                _Value = Value
                _Field = Field
                _Parent = Parent
                _IsAD = IsAD
                _ADField = ADField
            End Sub
            ''' <summary>
            ''' Inserts a path of names, reusing existing children. For example, adding
            ''' "Europe,Sales" and then "Europe,Support" gives Europe two children. Each new node
            ''' uses the name as both value and field. It consumes the caller's list with RemoveAt
            ''' and needs at least one element.
            ''' </summary>
            Public Sub Add(ByVal Names As List(Of String), Optional ByVal IsAD As Boolean = False, Optional ByVal ADField As String = "")
                Dim N As String = IIf(IsDBNull(Names(0)), "", Names(0))
                If _Nodes Is Nothing Then _Nodes = New Microsoft.VisualBasic.Collection
                Dim NewNode As DirectoryTree
                ' Collection keys ignore case, so "Sales" and "SALES" merge into whichever node
                ' was added first.
                If _Nodes.Contains(N) Then
                    NewNode = CType(_Nodes(N), DirectoryTree)
                Else
                    NewNode = New DirectoryTree(N, N, Me, IsAD, ADField)
                    NewNode._FullPath = True
                    _Nodes.Add(NewNode, N)
                End If
                If Names.Count > 1 Then
                    Names.RemoveAt(0)
                    NewNode.Add(Names, IsAD, ADField)
                End If
            End Sub
            ''' <summary>
            ''' Adds one row of column values (Elements) paired by position with column names
            ''' (Names). The row ("Sales","EU") with ["Department","Team"] gives Sales(Department)
            ''' &gt; EU(Team). DBNull becomes "", which displays as "(Unknown)". Both lists are
            ''' consumed, and Names must be at least as long as Elements.
            ''' </summary>
            Public Sub Add(ByVal Elements As List(Of Object), ByVal Names As List(Of String), Optional ByVal IsAD As Boolean = False, Optional ByVal ADField As String = "")
                Dim V As String = IIf(IsDBNull(Elements(0)), "", Elements(0))
                Dim N As String = IIf(IsDBNull(Names(0)), "", Names(0))
                If _Nodes Is Nothing Then _Nodes = New Microsoft.VisualBasic.Collection
                Dim NewNode As DirectoryTree
                If _Nodes.Contains(V) Then
                    NewNode = CType(_Nodes(V), DirectoryTree)
                Else
                    NewNode = New DirectoryTree(V, N, Me, IsAD, ADField)
                    _Nodes.Add(NewNode, V)
                End If
                If Elements.Count > 1 Then
                    Elements.RemoveAt(0)
                    Names.RemoveAt(0)
                    NewNode.Add(Elements, Names, IsAD, ADField)
                End If
            End Sub
        End Class
        ''' <summary>
        ''' Builds the department tree from the source named by UD_DEPARTMENTTREE_SOURCE. "AD" reads
        ''' branch paths from EM_T_DIRECTORY_TREE; anything else reads the distinct combinations of
        ''' the DepartmentFields columns, e.g. "Department,Team", from EM_T_USERS. The root is named
        ''' by UD_DEPARTMENTTREE_NAME, defaulting to "Directory". Any error gives Nothing.
        ''' </summary>
        Public Function GetDepartmentTreeData(ByVal DepartmentFields As String) As DirectoryTree
            Try
                If _C Is Nothing Then Connect()
                If _C.State <> ConnectionState.Open Then Connect()
                If _C.State <> ConnectionState.Open Then Return Nothing
                Dim RT As DirectoryTree = Nothing
                Dim Cat As String = Me("UD_DEPARTMENTTREE_SOURCE", "SQL")
                If Cat = "AD" Then
                    RT = New DirectoryTree(Me("UD_DEPARTMENTTREE_NAME", "Directory"), "", Nothing, True, "DirectoryBranch")
                    Dim CM As SqlCommand
                    CM = New SqlCommand("", _C)
                    Dim DR As SqlDataReader = Nothing
                    ' If the query ordered by Priority throws, for example when that column is
                    ' absent, the same query runs unordered.
                    Try
                        CM.CommandText = "SELECT BranchName FROM EM_T_DIRECTORY_TREE ORDER BY Priority"
                        DR = CM.ExecuteReader
                    Catch ex As Exception
                        CM.CommandText = "SELECT BranchName FROM EM_T_DIRECTORY_TREE"
                        DR = CM.ExecuteReader
                    End Try
                    Dim O As Object()
                    If DR.HasRows Then
                        Do While DR.Read
                            ' A new array for each row keeps earlier rows' lists separate.
                            ReDim O(DR.FieldCount - 1)
                            DR.GetValues(O)
                            ' Only the first column is used; each comma-separated part of
                            ' BranchName becomes one tree level.
                            RT.Add(O(0).ToString.Split(","c).ToList, True, "DirectoryBranch")
                        Loop
                    End If
                    DR.Close()
                    CM.Dispose()
                Else
                    RT = New DirectoryTree(Me("UD_DEPARTMENTTREE_NAME", "Directory"), "", Nothing, False, "")
                    Dim CM As SqlCommand
                    CM = New SqlCommand("", _C)
                    CM.CommandText = "SELECT DISTINCT " & DepartmentFields & " FROM EM_T_USERS ORDER BY " & DepartmentFields
                    Dim DR As SqlDataReader
                    Dim O As Object()
                    DR = CM.ExecuteReader()
                    If DR.HasRows Then
                        Do While DR.Read
                            ReDim O(DR.FieldCount - 1)
                            DR.GetValues(O)
                            ' The field list is split again for each row because Add removes items
                            ' from the list it is given. The select list and the names come from
                            ' the same string, so their positions line up.
                            RT.Add(O.ToList, DepartmentFields.Split(","c).ToList)
                        Loop
                    End If
                    DR.Close()
                    CM.Dispose()
                End If
                Return RT
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' The following properties each map one key in EM_T_SYSTEMCONFIG, with the getter's
        ''' default used when the row is missing.
        ''' </summary>
        Public Property DetailsPageName() As String
            Get
                Return Me("UD_DETAILSPAGE_URL", "Details.aspx")
            End Get
            Set(ByVal value As String)
                Me("UD_DETAILSPAGE_URL", "") = value
            End Set
        End Property
        Public Property DetailsPageDirectoryPathShow() As String
            Get
                Return Me("UD_DETAILSPAGE_DIRECTORYPATH_SHOW", "True")
            End Get
            Set(ByVal value As String)
                Me("UD_DETAILSPAGE_DIRECTORYPATH_SHOW", "") = value
            End Set
        End Property
        Public Property DepartmentTreeSource() As String
            Get
                Return Me("UD_DEPARTMENTTREE_SOURCE", "SQL")
            End Get
            Set(ByVal value As String)
                Me("UD_DEPARTMENTTREE_SOURCE", "") = value
            End Set
        End Property
        Public Property DepartmentTreeFields() As String
            Get
                ' Falls back to the OM_COLLEAGUE_TREE setting, then to "".
                Return Me("UD_DEPARTMENTTREE_FIELDS", Me("OM_COLLEAGUE_TREE", ""))
            End Get
            Set(ByVal value As String)
                Me("UD_DEPARTMENTTREE_FIELDS", "") = value
            End Set
        End Property

        ''' <summary>
        ''' Booleans are stored as "True" or "False" via ToString. A stored text that cannot convert
        ''' to Boolean throws in this getter, outside the settings getter's own error handling.
        ''' </summary>
        Public Property ShowDepartmentTree() As Boolean
            Get
                Return Me("UD_SHOW_DEPARTMENTTREE", CStr(False))
            End Get
            Set(ByVal value As Boolean)
                Me("UD_SHOW_DEPARTMENTTREE", "") = value.ToString
            End Set
        End Property
        Public Property ShowActivitiesOnDetail() As Boolean
            Get
                Return Me("UD_SHOW_ACTIVITIES_ON_DETAIL", CStr(True))
            End Get
            Set(ByVal value As Boolean)
                Me("UD_SHOW_ACTIVITIES_ON_DETAIL", "") = value.ToString
            End Set
        End Property
        Public Property useClick2Call() As Boolean
            Get
                Return Me("UD_USE_CLICK2CALL", CStr(True))
            End Get
            Set(ByVal value As Boolean)
                Me("UD_USE_CLICK2CALL", "") = value.ToString
            End Set
        End Property
        Public Property ShowDirectNumber() As Boolean
            Get
                Return Me("UD_SHOW_DIRECTNUMBER", CStr(True))
            End Get
            Set(ByVal value As Boolean)
                Me("UD_SHOW_DIRECTNUMBER", "") = value.ToString
            End Set
        End Property
        Public Property DepartmentFieldFormat() As String
            Get
                ' The default holds $$Title$$ and $$Department$$ placeholders separated by a
                ' comma.
                Return Me("UD_DEPARTMENT_FIELD", "$$Title$$,$$Department$$")
            End Get
            Set(ByVal value As String)
                Me("UD_DEPARTMENT_FIELD", "") = value.ToString
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Active Directory login helpers that share _path between all callers. IsAuthenticated and
    ''' VerifyLogin change it, and the constructor and GetMembers read or set it.
    ''' </summary>
    Public Class ActiveDirectory
        Private Shared _path As String = ""
        Private Shared _filterAttribute As String = ""
        Private Shared _PhoneBookVerification As String
        Private Shared _PhonebookAdministrator As String
        ''' <summary>
        ''' Sets the group names that VerifyLogin looks for in a user's memberOf list.
        ''' </summary>
        Shared Sub New()
            PhoneBookVerification = "PhoneBookVerification"
            PhonebookAdministrator = "PhonebookAdministrator"
        End Sub

        ''' <summary>
        ''' Writes the shared _path, so it affects every instance and the shared methods.
        ''' </summary>
        Public Sub New(ByVal path As String)
            _path = path
        End Sub

        ''' <summary>
        ''' Reading NativeObject forces a bind with the supplied credentials, so bad credentials
        ''' fail inside the Try and return False. On success the user's path and cn are stored in
        ''' the shared fields.
        ''' </summary>
        Public Shared Function IsAuthenticated(ByVal domain As String, ByVal username As String, ByVal pwd As String) As Boolean
            Dim domainAndUsername As String = domain & "\" & username
            Dim entry As New DirectoryServices.DirectoryEntry("", domainAndUsername, pwd)
            Try
                Dim obj As Object = entry.NativeObject
                Dim searcher As New DirectoryServices.DirectorySearcher(entry)
                searcher.Filter = "(SAMAccountName=" & username & ")"
                searcher.PropertiesToLoad.Add("cn")
                Dim result As DirectoryServices.SearchResult = searcher.FindOne
                If result Is Nothing Then
                    Return False
                End If
                _path = result.Path
                _filterAttribute = CStr(result.Properties("cn")(0))
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Returns the first component of each memberOf DN, joined with "|". "CN=Sales
        ''' Team,OU=Groups,DC=corp" gives "Sales Team|". A DN without "=" makes it return Nothing.
        ''' Bind failures on NativeObject are raised unwrapped; errors inside the Try are rethrown
        ''' with a prefixed message.
        ''' </summary>
        Public Shared Function GetGroups(ByVal Username As String, ByVal Password As String, ByVal ADPath As String) As String
            Dim entry As New DirectoryServices.DirectoryEntry(ADPath, Username, Password)
            Dim x As Object = entry.NativeObject

            Dim search As New DirectoryServices.DirectorySearcher(entry)
            search.Filter = "(SAMAccountName=" & GetLoginName(Username) & ")"
            search.PropertiesToLoad.Add("memberOf")
            Dim groupNames As New StringBuilder
            Try
                Dim result As DirectoryServices.SearchResult = search.FindOne
                Dim propertyCount As Integer = result.Properties("memberOf").Count
                Dim dn As String
                Dim equalsIndex, commaIndex As Integer
                Dim propertyCounter As Integer
                For propertyCounter = 0 To propertyCount - 1
                    dn = CStr(result.Properties("memberOf")(propertyCounter))
                    equalsIndex = dn.IndexOf("=", 1)
                    commaIndex = dn.IndexOf(",", 1)
                    If equalsIndex = -1 Then
                        Return Nothing
                    End If
                    ' Takes the text between the first "=" and the first ","; a DN with no comma
                    ' gives a negative length here and ends in the wrapped exception.
                    groupNames.Append(dn.Substring(equalsIndex + 1, commaIndex - equalsIndex - 1))
                    groupNames.Append("|")
                Next propertyCounter
            Catch ex As Exception
                Throw New Exception("Error obtaining group names. " & ex.Message)
            End Try
            Return groupNames.ToString
        End Function
        ''' <summary>
        ''' Binds to the shared _path and returns the mail values of the PhoneBookAdministrator
        ''' entry, each followed by "|". If no entry is found, FindOne returns Nothing and the
        ''' wrapped exception is raised.
        ''' </summary>
        Public Function GetMembers(ByVal Username As String, ByVal Password As String) As String
            Dim entry As New DirectoryServices.DirectoryEntry(_path, Username, Password)
            Dim x As Object = entry.NativeObject
            Dim search As New DirectoryServices.DirectorySearcher(entry)
            search.Filter = "(cn=PhoneBookAdministrator)"
            search.PropertiesToLoad.Add("mail")
            Dim ResultList As New StringBuilder
            Try
                Dim mails = search.FindOne.Properties("mail")
                For Each mail In mails
                    ResultList.Append(mail)
                    ResultList.Append("|")
                Next mail
            Catch ex As Exception
                Throw New Exception("Error obtaining group names. " & ex.Message)
            End Try
            Return ResultList.ToString
        End Function
        Public Shared Property PhoneBookVerification() As String
            Get
                Return _PhoneBookVerification
            End Get
            Set(ByVal Value As String)
                _PhoneBookVerification = Value
            End Set
        End Property

        Public Shared Property PhonebookAdministrator() As String
            Get
                Return _PhonebookAdministrator
            End Get
            Set(ByVal Value As String)
                _PhonebookAdministrator = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps group membership to a role. None means the lookup failed; User means it succeeded
        ''' without the admin group; Administrator means the admin group name was found. InStr
        ''' matches substrings, so any group name containing the configured text counts. Both flags
        ''' can be set together. A non-empty Domain replaces the shared path for later callers.
        ''' </summary>
        Public Shared Function VerifyLogin(ByVal username As String, ByVal password As String, Optional ByVal Domain As String = "") As UserAttributes
            Dim attributes As New UserAttributes
            Try
                If Domain <> "" Then _path = "LDAP://" + Domain
                attributes.UserRole = UserRoles.User
                Dim memberOf As String = GetGroups(username, password, _path)
                If (InStr(memberOf, PhoneBookVerification) <> 0) Then attributes.PhonebookVerification = True

                If (InStr(memberOf, PhonebookAdministrator) <> 0) Then
                    attributes.UserRole = UserRoles.Administrator
                End If
                Return attributes
            Catch ex As Exception
                attributes.UserRole = UserRoles.None
                Return attributes
            End Try
        End Function
        Public Class UserAttributes
            Public UserRole As UserRoles = UserRoles.None
            Public PhonebookVerification As Boolean = False
        End Class
        Public Enum UserRoles
            None
            User
            Administrator
        End Enum
    End Class

    ''' <summary>
    ''' Reads Colors/Colors.ini from the application root into session values. Each recognised
    ''' header line takes the very next line as its value, and any other line is ignored. A header
    ''' on the last line stores Nothing.
    ''' </summary>
    Public Class Colors
        Public Shared Sub BuildColors()
            Dim fs As New IO.StreamReader(Web.HttpContext.Current.Request.PhysicalApplicationPath + "/Colors/Colors.ini")
            Dim Line As String
            Do While fs.Peek >= 0
                Line = fs.ReadLine
                Select Case Line
                    Case "[FontHeadColor]"
                        Web.HttpContext.Current.Session("FontHeadColor") = fs.ReadLine()
                    Case "[BackHeadColor]"
                        Web.HttpContext.Current.Session("BackHeadColor") = fs.ReadLine()
                    Case "[BackColor]"
                        Web.HttpContext.Current.Session("BackColor") = fs.ReadLine()
                    Case "[FontColor]"
                        Web.HttpContext.Current.Session("FontColor") = fs.ReadLine()
                    Case "[BorderColor]"
                        Web.HttpContext.Current.Session("BorderColor") = fs.ReadLine()
                    Case "[BorderHeadColor]"
                        Web.HttpContext.Current.Session("BorderHeadColor") = fs.ReadLine()
                End Select
            Loop
            fs.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Encrypts and decrypts strings with Rijndael using the class's Key and Iv. Ciphertext travels
    ''' as Base64, so Decrypt accepts only what Encrypt produced with the same Key and Iv.
    ''' </summary>
    Public Class CryptoScan
        'Create a series of bytes that act as the private key
        Private Key() As Byte = {0, 0, 0, 0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, 0, 0, 0}

        'Create a series of bytes that act as the initialization vector
        Private Iv() As Byte = {0, 0, 0, 0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, 0, 0, 0}

        'Create an object that allows us to work with the Rijndael algorithm

        Private SymCrypt As SymmetricAlgorithm = SymmetricAlgorithm.Create("Rijndael")

        '***********************************************
        Function Encrypt(ByVal txtToEncrypt As String) As String
            ' Errors in any statement are skipped instead of raised, so callers never get an
            ' exception from this method.
            On Error Resume Next
            'Translate the string passed in into bytes
            Dim toBytes() As Byte = New System.Text.UTF8Encoding().GetBytes(txtToEncrypt)

            'Create a CryptoStream and associate it with our software-encryption device
            Dim enc As ICryptoTransform = SymCrypt.CreateEncryptor(Key, Iv)
            'creates the stream that will store all the encrypted values
            Dim ms As New MemoryStream
            Dim sout As New CryptoStream(ms, enc, CryptoStreamMode.Write)

            'Write the encrypted data to the CryptoStream
            sout.Write(toBytes, 0, toBytes.Length)
            ' Writes the final padded block. With the default PKCS7 padding, 5 input bytes become
            ' 16 cipher bytes, which is 24 Base64 characters.
            sout.FlushFinalBlock()
            sout.Close()
            ' MemoryStream.ToArray still returns the written bytes after the stream is closed.
            ms.Close()
            'return the value of the encrypted stream array, convert to string
            Return System.Convert.ToBase64String(ms.ToArray())

        End Function

        '***********************************************************
        Function Decrypt(ByVal encryptedText As String) As String
            ' As in Encrypt, failing statements are skipped instead of raised.
            On Error Resume Next

            'Translate the string that's returning the value into bytes
            Dim toBytes() As Byte = Convert.FromBase64String(encryptedText)
            Dim length As Integer
            'Create a CryptoStream and associate it with our software-encryption device
            Dim dec As ICryptoTransform = SymCrypt.CreateDecryptor(Key, Iv)

            'Create a stream that holds the encrypted values
            Dim ms As New MemoryStream(toBytes)
            Dim sout As New CryptoStream(ms, dec, CryptoStreamMode.Read)

            'Create a place to hold our decrypted text
            Dim decryptedBytes(toBytes.Length) As Byte

            'Read the decrypted values from the ciphertext stream
            length = sout.Read(decryptedBytes, 0, decryptedBytes.Length)
            ms.Close()
            sout.Close()
            'Convert the whole byte array of decrypted values into a string
            Return New System.Text.UTF8Encoding().GetString(decryptedBytes, 0, length)
        End Function

    End Class

    Public Class Log
        Public Sub Logmessage(ByVal msg As String)
            Try
                Dim r As New Reg
                If Not CBool(r.b.GetValue("LogEnabled", True)) Then Exit Sub
                Dim Prefix As String = ""
                Prefix = Web.HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
                If Prefix = "" Then Prefix = Web.HttpContext.Current.Request.ServerVariables("REMOTE_ADDR").Replace(":", "")
                Prefix = Prefix.Replace("\", "").Replace("/", "")
                ' LogPath is joined to the file name directly, so it must end with a path
                ' separator, as the default "\log\" does.
                Dim DirPath As String = r.b.GetValue("LogPath", Web.HttpContext.Current.Request.PhysicalApplicationPath + "\log\")
                r = Nothing
                Dim FilePath As String = DirPath & Prefix & "_Phonebook.log"
                Dim LogFile As Integer = FreeFile()

                ' Make sure File is not bigger than 1mg, if it is remove it'
                Try
                    ' Files over 1,000,000 bytes are deleted, so logging starts a fresh file. A
                    ' missing file makes FileLen throw, which is ignored.
                    If FileLen(FilePath) > 1000000 Then Kill(FilePath)
                Catch ex As Exception
                End Try

                FileOpen(LogFile, FilePath, OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
                ' VB's WriteLine writes the text in double quotes.
                WriteLine(LogFile, Prefix & " " & Now() & " " & msg)

                FileClose(LogFile)
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Translations from Languages/&lt;culture&gt;.ini, held in a Collection shared by all
    ''' instances and keyed "[Section],Name".
    ''' </summary>
    Public Class Language
        Private Shared Values As New Microsoft.VisualBasic.Collection
        Private Class Translation
            Private Section As String = ""
            Private Name As String = ""
            Public Value As String = ""
            ''' <summary>
            ''' Builds an entry from section, name and value given separately.
            ''' </summary>
            Public Sub New(ByVal S As String, ByVal n As String, ByVal V As String)
                Section = S
                Name = n
                Value = V
            End Sub
            ''' <summary>
            ''' Splits on "=": "Title=A=B" keeps only "A". A line with no "=" keeps its name with an
            ''' empty value, because the error is caught after Name is set.
            ''' </summary>
            Public Sub New(ByVal S As String, ByVal line As String)
                Try
                    Section = S
                    Dim AUX = line.Split("="c)
                    Name = AUX(0)
                    Value = AUX(1)
                Catch ex As Exception
                End Try
            End Sub
            ''' <summary>
            ''' Section keeps its brackets, so a key looks like "[Login],Title".
            ''' </summary>
            Public Function Key() As String
                Return Section & "," & Name
            End Function
        End Class
        ''' <summary>
        ''' The UD_WEBPB_LANGUAGE setting, when present, overrides CultureName. The connection part
        ''' has no error handling, so a database failure reaches the caller. A missing ini file is
        ''' ignored and leaves the entries loaded earlier.
        ''' </summary>
        Public Sub New(ByVal ConnectionString As String, Optional ByVal CultureName As String = "en-US")
            Dim C = New System.Data.SqlClient.SqlConnection(ConnectionString)
            C.Open()
            Dim CM As SqlCommand
            Dim DR As SqlDataReader
            CM = New SqlCommand("", C)
            CM.CommandText = "SELECT Value FROM EM_T_SYSTEMCONFIG WHERE Name = 'UD_WEBPB_LANGUAGE'"
            DR = CM.ExecuteReader()
            DR.Read()
            If DR.HasRows AndAlso Not IsDBNull(DR("Value")) Then
                CultureName = DR("Value")
            End If
            DR.Close()
            CM.Dispose()
            C.Close()
            C.Dispose()
            Try
                Dim IniFile As IO.StreamReader
                Dim Line As String
                Dim Section As String = ""
                ' The file is read as ISO-8859-1 text.
                IniFile = New IO.StreamReader(Web.HttpContext.Current.Request.PhysicalApplicationPath & "/Languages/" & CultureName & ".ini", System.Text.Encoding.GetEncoding("iso-8859-1"))
                Do While IniFile.EndOfStream = False
                    Line = IniFile.ReadLine()
                    ' Lines before the first section are stored with an empty section, e.g. key
                    ' ",Title".
                    If Line.StartsWith("[") Then
                        Section = Line
                    Else
                        Dim t As New Translation(Section, Line)
                        ' Later duplicates replace earlier ones. Because Values is shared, loading
                        ' another language overwrites matching keys and keeps keys the new file
                        ' lacks.
                        If Values.Contains(t.Key) Then Values.Remove(t.Key)
                        Values.Add(t, t.Key)
                    End If
                Loop
                IniFile.Close()
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Page must include the brackets, e.g. FindText("[Login]", "Title", "Title"). Missing keys
        ''' and errors both give DefaultText.
        ''' </summary>
        Public Function FindText(ByVal Page As String, ByVal Name As String, ByVal DefaultText As String) As String
            Try
                If Values.Contains(Page & "," & Name) Then
                    Return Values.Item(Page & "," & Name).Value
                End If
                Return DefaultText
            Catch ex As Exception
                Return DefaultText
            End Try
        End Function
    End Class

End Class
