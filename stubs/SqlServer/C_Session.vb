' Remplaçant (stand-in) de Microsoft SQL Server, pour les essais seulement : une connexion TDS 7.4 (PRELOGIN,
' LOGIN7, lots SQL, RPC sp_executesql, attention, RESETCONNECTION des connexions du pool) et la traduction
' vers SQLite du seul T-SQL qu'envoie AldaVia (préfixes [dbo]., DELETE sans FROM, ALTER TABLE ADD de deux
' colonnes, INFORMATION_SCHEMA.TABLES, CREATE DATABASE, sp_detach_db, SET FMTONLY / NO_BROWSETABLE).

''' <summary>
''' Une connexion cliente. Les réponses sont construites entières en mémoire (sous le verrou du serveur pour
''' la part SQLite), puis envoyées en paquets.
''' </summary>
Friend Class C_Session
    ''' <summary>
    ''' Responses are always cut into 4096-byte packets, even though login echoes back whatever
    ''' packet size the client asked for. Real SQL Server splits its responses at the negotiated
    ''' size.
    ''' </summary>
    Private Const TAILLE_PAQUET As Integer = 4096
    ' Collation par défaut : Latin1_General, insensible à la casse (LCID 0x0409, ordre 52, page 1252)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ' Types à taille fixe, dans l'ordre de TypeCol : avec NULL permis (INTN, BITN, DATETIMN) ou non
    Private Shared ReadOnly TypesN As Byte() = {&H26, &H26, &H68, &H6F}
    Private Shared ReadOnly TypesFixes As Byte() = {&H38, &H7F, &H32, &H3D}
    Private Shared ReadOnly Tailles As Byte() = {4, 8, 1, 8}

    Private Shared ReadOnly RxOption As New Regex("^SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)$", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxOptionSep As New Regex("(\bSET\s+(?:FMTONLY|NO_BROWSETABLE)\s+(?:ON|OFF)\b)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxCreeBase As New Regex("^CREATE\s+DATABASE\s+(?:\[((?:[^\]]|\]\])+)\]|(\w+))", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxDetache As New Regex("^EXEC(?:UTE)?\s+sp_detach_db\s+(?:(@\w+)|N?'((?:[^']|'')*)')", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxDbo As New Regex("(\[dbo\]|\bdbo)\.", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxSchema As New Regex("\bINFORMATION_SCHEMA\.TABLES\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxDelete As New Regex("^DELETE\s+(?!FROM\b)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxMax As New Regex("\b(NVARCHAR|VARBINARY)\s*\(\s*MAX\s*\)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxNVarChar As New Regex("\bNVARCHAR\s*\(\s*-?\d+\s*\)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RxAlter As New Regex("^ALTER\s+TABLE\s+(\S+)\s+ADD\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ' Messages de SQLite → erreurs de SQL Server ; {0} base, {1} {2} groupes, {3} verbe, {4} table de l'ALTER
    Private Shared ReadOnly Erreurs As (Motif As String, Numero As Integer, Classe As Byte, Texte As String)() = {
        ("UNIQUE constraint failed: (\w+)\.", 2627, 14, "Violation of PRIMARY KEY constraint 'PK_{1}'. Cannot insert duplicate key in object 'dbo.{1}'."),
        ("NOT NULL constraint failed: (\w+)\.(\w+)", 515, 16, "Cannot insert the value NULL into column '{2}', table '{0}.dbo.{1}'; column does not allow nulls. {3} fails."),
        ("no such table: (?:\w+\.)?(\S+)", 208, 16, "Invalid object name '{1}'."),
        ("no such column: (?:\w+\.)?(\S+)", 207, 16, "Invalid column name '{1}'."),
        ("duplicate column name: (\S+)", 2705, 16, "Column names in each table must be unique. Column name '{1}' in table '{4}' is specified more than once."),
        ("table \[?(\w+)\]? already exists", 2714, 16, "There is already an object named '{1}' in the database."),
        ("(near .*syntax error)", 102, 15, "Incorrect syntax ({1})."),
        ("(.+)$", 50000, 16, "{1}")}

    Private Enum TypeCol
        Int
        BigInt
        Bit
        DateTime
        [Decimal]
        NVarChar
        NVarCharMax
        VarBinaryMax
        Aucun ' expression : typée d'après ses valeurs
    End Enum

    Private Class C_Colonne
        Public Nom As String
        Public Type As TypeCol = TypeCol.Aucun
        Public Taille As Integer
        Public Nullable As Boolean = True
        Public Table As String = ""
        Public ColonneBase As String = ""
        Public Cle As Boolean
    End Class

    Private Class C_Parametre
        Public Nom As String
        Public Valeur As Object
        Public Defaut As Boolean
    End Class

    Private ReadOnly _Serveur As C_SqlServer
    Private ReadOnly _Client As TcpClient
    Private _Flux As NetworkStream
    Private _Base As String
    Private _BaseLogin As String
    Private _FmtOnly As Boolean
    Private _Browse As Boolean

    Public Sub New(Serveur As C_SqlServer, Client As TcpClient)
        _Serveur = Serveur
        _Client = Client
    End Sub

    Public Sub Traite()
        Try
            _Flux = _Client.GetStream()
            Do
                Dim Type, Statut As Byte
                Dim m = LitMessage(Type, Statut)
                If m Is Nothing Then Exit Do
                Dim Rep As New C_Tampon
                Select Case Type
                    Case &H12
                        ' VERSION 12.0.2000, ENCRYPTION 2 (non géré), INSTOPT 0, MARS 0
                        Rep.Ecrit(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                              12, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10
                        If Not Login(m, Rep) Then
                            Envoie(Rep)
                            Exit Do
                        End If
                    Case &H1, &H3
                        ' RESETCONNECTION(SKIPTRAN) : 1re requête d'une connexion reprise du pool
                        If (Statut And &H18) <> 0 Then Reinitialise(Rep)
                        Dim e = BitConverter.ToInt32(m, 0) ' ALL_HEADERS
                        If Type = &H1 Then
                            Lot(Encoding.Unicode.GetString(m, e, m.Length - e), Nothing, Nothing, Rep)
                        Else
                            Rpc(m, e, Rep)
                        End If
                    Case &H6
                        Fin(Rep, &HFD, &H20, 0, 0) ' attention : DONE_ATTN
                End Select
                Envoie(Rep)
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            _Serveur.Termine(_Client)
        End Try
    End Sub

#Region "Paquets"
    Private Function LitMessage(ByRef Type As Byte, ByRef Statut As Byte) As Byte()
        Dim Corps As New MemoryStream
        Dim Entete(7) As Byte
        Dim Premier = True
        Do
            If Not Lit(Entete, 8) Then Return Nothing
            If Premier Then
                Type = Entete(0)
                Statut = Entete(1)
                Premier = False
            End If
            Dim n = (CInt(Entete(2)) << 8 Or Entete(3)) - 8
            Dim d(n - 1) As Byte
            If Not Lit(d, n) Then Return Nothing
            Corps.Write(d, 0, n)
        Loop Until (Entete(1) And 1) <> 0
        Return Corps.ToArray()
    End Function

    Private Function Lit(b As Byte(), n As Integer) As Boolean
        Dim Lu = 0
        While Lu < n
            Dim k = _Flux.Read(b, Lu, n - Lu)
            If k <= 0 Then Return False
            Lu += k
        End While
        Return True
    End Function

    Private Sub Envoie(Rep As C_Tampon)
        Dim d = Rep.ToArray()
        If d.Length = 0 Then Return
        Dim s As New MemoryStream
        Dim p = 0, Num = 1
        While p < d.Length
            Dim n = Math.Min(TAILLE_PAQUET - 8, d.Length - p)
            Dim Dernier = (p + n = d.Length)
            ' The SPID bytes of every packet header are always zero. Real SQL Server writes the
            ' session's process id there.
            s.Write(New Byte() {4, CByte(If(Dernier, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(Num And &HFF), 0}, 0, 8)
            s.Write(d, p, n)
            p += n
            Num += 1
        End While
        _Flux.Write(s.GetBuffer(), 0, CInt(s.Length))
    End Sub
#End Region

#Region "Connexion"
    Private Function Login(m As Byte(), Rep As C_Tampon) As Boolean
        Dim Champ = Function(Pos As Integer) Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, Pos), BitConverter.ToUInt16(m, Pos + 2) * 2)
        Dim User = Champ(40)
        Dim Base = Champ(68)
        ' Mot de passe : chaque octet a ses deux moitiés permutées puis XOR 0xA5
        Dim Po As Integer = BitConverter.ToUInt16(m, 44)
        Dim Pw(BitConverter.ToUInt16(m, 46) * 2 - 1) As Byte
        For i = 0 To Pw.Length - 1
            Dim x = m(Po + i) Xor &HA5
            Pw(i) = CByte(((x << 4) Or (x >> 4)) And &HFF)
        Next
        If Base = "" Then Base = "master"
        If Not _Serveur.LoginValide(User, Encoding.Unicode.GetString(Pw)) Then
            Erreur(Rep, 18456, 14, $"Login failed for user '{User}'.")
            Fin(Rep, &HFD, 2, 0, 0)
            Return False
        End If
        If Not _Serveur.BaseExiste(Base) Then
            Erreur(Rep, 4060, 11, $"Cannot open database ""{Base}"" requested by the login. The login failed.")
            Erreur(Rep, 18456, 14, $"Login failed for user '{User}'.")
            Fin(Rep, &HFD, 2, 0, 0)
            Return False
        End If
        _Base = Base
        _BaseLogin = Base
        ' A successful login here returns only the database, collation and packet-size ENVCHANGE
        ' tokens, then LOGINACK. Real SQL Server also sends a language ENVCHANGE and informational
        ' messages 5701 and 5703.
        EnvChange(Rep, 1, Base, "master")
        Dim t As New C_Tampon
        t.Octet(7) ' collation
        t.Octet(5)
        t.Ecrit(Collation)
        t.Octet(0)
        Rep.Jeton(&HE3, t)
        t = New C_Tampon ' LOGINACK : T-SQL, TDS 7.4
        t.Octet(1)
        t.Ecrit(New Byte() {&H74, 0, 0, 4})
        t.BVarChar("SqlServer (remplaçant)")
        t.Ecrit(New Byte() {12, 0, 7, &HD0})
        Rep.Jeton(&HAD, t)
        Dim Taille = BitConverter.ToInt32(m, 8).ToString(Inv)
        EnvChange(Rep, 4, Taille, Taille)
        Fin(Rep, &HFD, 0, 0, 0)
        Return True
    End Function

    Private Sub Reinitialise(Rep As C_Tampon)
        ' This reset restores only the login database, FMTONLY and NO_BROWSETABLE. Real SQL Server
        ' also resets the other SET options, drops temporary tables and rolls back open
        ' transactions.
        _Base = _BaseLogin
        _FmtOnly = False
        _Browse = False
        Dim t As New C_Tampon ' ENVCHANGE 18 : RESETCONNECTIONACK
        t.Octet(18)
        t.Octet(0)
        t.Octet(0)
        Rep.Jeton(&HE3, t)
    End Sub
#End Region

#Region "Requêtes"
    ''' <summary>
    ''' RPC : sp_executesql (ProcID 10), le seul envoyé : @stmt, @params, puis les valeurs.
    ''' </summary>
    Private Sub Rpc(m As Byte(), p As Integer, Rep As C_Tampon)
        Dim Params As New List(Of C_Parametre)
        Try
            Dim n As Integer = BitConverter.ToUInt16(m, p)
            p += If(n = &HFFFF, 4, 2 + n * 2) + 2 ' ProcID ou nom, puis options
            While p < m.Length
                Dim Par As New C_Parametre With {.Nom = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)}
                p += 1 + m(p) * 2
                Par.Defaut = (m(p) And 2) <> 0 ' fDefaultValue : valeur Nothing côté client
                p += 1
                Par.Valeur = LitValeur(m, p)
                Params.Add(Par)
            End While
        Catch ex As Exception
            Erreur(Rep, 50000, 16, ex.Message)
            Fin(Rep, &HFE, 2, 0, 0)
            Return
        End Try
        ' Every RPC runs as sp_executesql, whatever procedure id or name the request carries. Real
        ' SQL Server runs the procedure that is named.
        Lot(CStr(Params(0).Valeur), Params.Skip(2).ToList(), If(Params.Count > 1, CStr(Params(1).Valeur), ""), Rep)
    End Sub

    ''' <summary>
    ''' La valeur d'un paramètre RPC, prête pour SQLite : int/bigint, bit en 0/1, datetime en texte triable,
    ''' nvarchar en String, varbinary en Byte() ; max en PLP. NULL → DBNull.
    ''' </summary>
    Private Function LitValeur(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p)
        p += 1
        Select Case t
            Case &H26, &H68, &H6F ' INTN, BITN, DATETIMN
                Dim n = m(p + 1)
                p += 2 + n
                If n = 0 Then Return DBNull.Value
                Dim q = p - n
                If t = &H68 Then Return CInt(m(q))
                If t = &H6F Then
                    Dim d = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, q)).AddTicks(BitConverter.ToUInt32(m, q + 4) * 100000L \ 3)
                    Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
                End If
                Return If(n = 8, CObj(BitConverter.ToInt64(m, q)), If(n = 4, BitConverter.ToInt32(m, q), If(n = 2, BitConverter.ToInt16(m, q), CInt(m(q)))))
            Case &HE7, &HA5 ' NVARCHAR, BIGVARBINARY
                Dim Max As Integer = BitConverter.ToUInt16(m, p)
                p += If(t = &HE7, 7, 2) ' + collation
                Dim d As New MemoryStream
                If Max = &HFFFF Then ' PLP : longueur totale, morceaux, morceau vide
                    Dim Total = BitConverter.ToUInt64(m, p)
                    p += 8
                    If Total = ULong.MaxValue Then Return DBNull.Value
                    Do
                        Dim c = BitConverter.ToInt32(m, p)
                        p += 4
                        If c = 0 Then Exit Do
                        d.Write(m, p, c)
                        p += c
                    Loop
                Else
                    Dim n As Integer = BitConverter.ToUInt16(m, p)
                    p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    d.Write(m, p, n)
                    p += n
                End If
                If t = &HE7 Then Return Encoding.Unicode.GetString(d.ToArray())
                Return d.ToArray()
            Case Else
                ' Only INTN, BITN, DATETIMN, NVARCHAR and BIGVARBINARY parameters are read. Any
                ' other type ends the request with error 50000, whereas SQL Server accepts every
                ' TDS parameter type.
                Throw New NotSupportedException($"Type de paramètre TDS 0x{t:X2} non géré")
        End Select
    End Function

    ''' <summary>
    ''' Un lot SQL (Params Nothing) ou le texte de sp_executesql : instruction par instruction, arrêt à la
    ''' première erreur.
    ''' </summary>
    Private Sub Lot(Sql As String, Params As List(Of C_Parametre), Decl As String, Rep As C_Tampon)
        Dim EnProc = Params IsNot Nothing
        Dim EnErreur = False
        SyncLock _Serveur.Verrou
            Try
                Dim Defaut = If(EnProc, Params.Find(Function(x) x.Defaut), Nothing)
                If Defaut IsNot Nothing Then Throw New C_ErreurSql(8178, 16, $"The parameterized query '({Decl}){Sql}' expects the parameter '{Defaut.Nom}', which was not supplied.")
                Dim Instr = Decoupe(Sql)
                If Instr.Count = 0 AndAlso Not EnProc Then Fin(Rep, &HFD, 0, 0, 0)
                For i = 0 To Instr.Count - 1
                    Execute(Instr(i), Params, Rep, EnProc OrElse i < Instr.Count - 1)
                Next
            Catch ex As C_ErreurSql
                EnErreur = True
                Erreur(Rep, ex.Numero, ex.Classe, ex.Message)
            Catch ex As Exception
                EnErreur = True
                Erreur(Rep, 50000, 16, ex.Message)
            End Try
        End SyncLock
        If EnProc Then
            Rep.Octet(&H79) ' RETURNSTATUS
            Rep.I32(0)
            Fin(Rep, &HFE, If(EnErreur, 2, 0), 0, 0)
        ElseIf EnErreur Then
            Fin(Rep, &HFD, 2, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Coupe aux ; (hors '...' et [...]) et autour des SET FMTONLY / NO_BROWSETABLE, que SqlClient colle
    ''' sans ; après le SELECT.
    ''' </summary>
    Private Function Decoupe(Sql As String) As List(Of String)
        Dim l As New List(Of String)
        Dim d = 0, i = 0
        While i < Sql.Length
            Dim c = Sql(i)
            If c = "'"c OrElse c = "["c Then
                Dim j = Sql.IndexOf(If(c = "["c, "]"c, "'"c), i + 1)
                i = If(j < 0, Sql.Length, j + 1)
            ElseIf c = ";"c Then
                l.Add(Sql.Substring(d, i - d))
                i += 1
                d = i
            Else
                i += 1
            End If
        End While
        l.Add(Sql.Substring(d))
        Return l.SelectMany(Function(x) RxOptionSep.Split(x)).Select(Function(x) x.Trim()).Where(Function(x) x <> "").ToList()
    End Function

    Private Sub Execute(Sql As String, Params As List(Of C_Parametre), Rep As C_Tampon, Suite As Boolean)
        Dim Jeton = If(Params Is Nothing, &HFD, &HFF) ' DONE, ou DONEINPROC dans sp_executesql
        Dim Plus = If(Suite, 1, 0) ' DONE_MORE
        Dim m = RxOption.Match(Sql)
        If m.Success Then
            Dim Actif = m.Groups(2).Value.ToUpperInvariant() = "ON"
            If m.Groups(1).Value.ToUpperInvariant() = "FMTONLY" Then _FmtOnly = Actif Else _Browse = Actif
            Fin(Rep, Jeton, Plus, 0, 0)
            Return
        End If
        m = RxCreeBase.Match(Sql)
        If m.Success Then
            _Serveur.CreeBase(If(m.Groups(1).Success, m.Groups(1).Value.Replace("]]", "]"), m.Groups(2).Value))
            Fin(Rep, Jeton, Plus, 0, 0)
            Return
        End If
        m = RxDetache.Match(Sql)
        If m.Success Then
            Dim Lie As New List(Of Integer)
            Dim Nom = If(m.Groups(2).Success, m.Groups(2).Value.Replace("''", "'"), Variables(m.Groups(1).Value, Params, Lie))
            If Lie.Count > 0 Then Nom = CStr(Params(Lie(0)).Valeur)
            _Serveur.DetacheBase(Nom)
            Fin(Rep, Jeton, Plus, 0, 0)
            Return
        End If

        Dim Lies As New List(Of Integer)
        Dim Cmds = Traduit(Sql, Params, Lies)
        Dim Verbe = Regex.Match(Sql, "^\w+").Value.ToUpperInvariant()
        Dim Cnx = _Serveur.Base(_Base)
        Try
            If Verbe = "SELECT" Then
                ' Under FMTONLY this SELECT still runs in SQLite and only its rows are dropped.
                ' SQL Server executes nothing and returns metadata only.
                Using Cmd = Commande(Cmds(0), Cnx, Params, Lies), r = Cmd.ExecuteReader()
                    Resultat(r, Rep, Jeton, Plus)
                End Using
            ElseIf _FmtOnly Then
                Fin(Rep, Jeton, Plus, 0, 0) ' sous FMTONLY rien n'est exécuté
            Else
                Dim n = 0
                Using Tr = Cnx.BeginTransaction() ' un ALTER de deux colonnes passe en entier ou pas du tout
                    For Each c In Cmds
                        Using Cmd = Commande(c, Cnx, Params, Lies)
                            n = Cmd.ExecuteNonQuery()
                        End Using
                    Next
                    Tr.Commit()
                End Using
                Dim Code = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, Verbe)
                If Code >= 0 Then Fin(Rep, Jeton, Plus Or &H10, &HC3 + Code, n) Else Fin(Rep, Jeton, Plus, 0, 0)
            End If
        Catch ex As SqliteException
            Dim Table = Regex.Match(Sql, "^ALTER\s+TABLE\s+(?:\[?dbo\]?\.)?\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            For Each e In Erreurs
                Dim g = Regex.Match(ex.Message, e.Motif)
                ' Error 2627 always names PK_ plus the table, even when a UNIQUE index fails. Real
                ' SQL Server names the actual constraint and adds the duplicate key value. SQLite
                ' errors with no pattern become number 50000, which SQL Server uses for RAISERROR
                ' messages given without a number.
                If g.Success Then Throw New C_ErreurSql(e.Numero, e.Classe, String.Format(e.Texte, _Base, g.Groups(1).Value, g.Groups(2).Value, Verbe, Table))
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Le T-SQL d'AldaVia en SQLite ; une instruction, ou deux pour l'ALTER TABLE ADD de deux colonnes.
    ''' </summary>
    Private Function Traduit(Sql As String, Params As List(Of C_Parametre), Lies As List(Of Integer)) As List(Of String)
        Dim s = Variables(Sql, Params, Lies)
        s = RxDbo.Replace(s, "")
        s = RxSchema.Replace(s, "(SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table')")
        s = RxDelete.Replace(s, "DELETE FROM ")
        s = RxMax.Replace(s, "$1(-1)")
        s = RxNVarChar.Replace(s, "$0 COLLATE NOCASE") ' comparaisons sans égard à la casse, comme SQL Server
        Dim a = RxAlter.Match(s)
        If Not a.Success Then Return New List(Of String) From {s}
        Dim l As New List(Of String)
        Dim Niveau = 0, d = 0
        Dim Cols = a.Groups(2).Value & ","
        For i = 0 To Cols.Length - 1
            If Cols(i) = "("c Then Niveau += 1
            If Cols(i) = ")"c Then Niveau -= 1
            If Cols(i) = ","c AndAlso Niveau = 0 Then
                l.Add($"ALTER TABLE {a.Groups(1).Value} ADD COLUMN {Cols.Substring(d, i - d).Trim()}")
                d = i + 1
            End If
        Next
        Return l
    End Function

    ''' <summary>
    ''' Les @noms (sans égard à la casse) deviennent :vN, N le rang du paramètre ; un nom non déclaré donne
    ''' l'erreur 137, au lieu du NULL que lierait SQLite.
    ''' </summary>
    Private Function Variables(Sql As String, Params As List(Of C_Parametre), Lies As List(Of Integer)) As String
        Dim sb As New StringBuilder
        Dim i = 0
        While i < Sql.Length
            Dim c = Sql(i)
            If c = "'"c OrElse c = "["c Then
                Dim j = Sql.IndexOf(If(c = "["c, "]"c, "'"c), i + 1)
                If j < 0 Then j = Sql.Length - 1
                sb.Append(Sql, i, j - i + 1)
                i = j + 1
            ElseIf c = "@"c Then
                Dim j = i + 1
                While j < Sql.Length AndAlso (Char.IsLetterOrDigit(Sql(j)) OrElse Sql(j) = "_"c)
                    j += 1
                End While
                Dim Nom = Sql.Substring(i, j - i)
                Dim k = If(Params Is Nothing, -1, Params.FindIndex(Function(x) String.Equals(x.Nom, Nom, StringComparison.OrdinalIgnoreCase)))
                ' In a plain batch Params is Nothing, so every @name fails with 137, including
                ' variables declared by DECLARE in the same batch. A name such as @@ROWCOUNT fails
                ' as "@" as well, while SQL Server accepts both.
                If k < 0 Then Throw New C_ErreurSql(137, 15, $"Must declare the scalar variable ""{Nom}"".")
                If Not Lies.Contains(k) Then Lies.Add(k)
                sb.Append(":v").Append(k)
                i = j
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Function Commande(Texte As String, Cnx As SqliteConnection, Params As List(Of C_Parametre), Lies As List(Of Integer)) As SqliteCommand
        Dim Cmd As New SqliteCommand(Texte, Cnx)
        For Each k In Lies
            Cmd.Parameters.Add(New SqliteParameter(":v" & k, Params(k).Valeur))
        Next
        Return Cmd
    End Function
#End Region

#Region "Résultats"
    ''' <summary>
    ''' COLMETADATA typé d'après les types déclarés des colonnes, en navigation (NO_BROWSETABLE ON) TABNAME et
    ''' COLINFO (table de base, clé) pour SqlCommandBuilder, puis les lignes (aucune sous FMTONLY) et DONE.
    ''' </summary>
    Private Sub Resultat(r As SqliteDataReader, Rep As C_Tampon, Jeton As Integer, Plus As Integer)
        Dim Schema As DataTable = Nothing
        Try
            Schema = r.GetSchemaTable()
        Catch ex As Exception
        End Try
        Dim Cols As New List(Of C_Colonne)
        For i = 0 To r.FieldCount - 1
            Dim c As New C_Colonne With {.Nom = r.GetName(i)}
            If Schema IsNot Nothing Then
                Dim s = Schema.Rows(i)
                If Not IsDBNull(s("BaseTableName")) Then c.Table = CStr(s("BaseTableName"))
                If Not IsDBNull(s("BaseColumnName")) Then c.ColonneBase = CStr(s("BaseColumnName"))
                c.Cle = Equals(s("IsKey"), True)
                c.Nullable = Not Equals(s("AllowDBNull"), False)
            End If
            ' Aliases are lost as well: SELECT COUNT(*) AS N returns a column with an empty name
            ' here, while SQL Server returns N.
            If c.Table = "" Then c.Nom = "" ' expression : sans nom, comme sous SQL Server
            Dim d = r.GetDataTypeName(i).ToUpperInvariant()
            Dim n = Regex.Match(d, "\((-?\d+)").Groups(1).Value
            If d.StartsWith("NVARCHAR") Then
                c.Type = If(n = "-1", TypeCol.NVarCharMax, TypeCol.NVarChar)
                c.Taille = If(n = "" OrElse n = "-1", 4000, CInt(n))
            ElseIf d.StartsWith("VARBINARY") Then
                c.Type = TypeCol.VarBinaryMax
            ElseIf d = "BIT" Then
                c.Type = TypeCol.Bit
            ElseIf d = "DATETIME" Then
                c.Type = TypeCol.DateTime
            ElseIf d.StartsWith("DECIMAL") Then
                c.Type = TypeCol.Decimal
            ElseIf d.StartsWith("INT") Then
                c.Type = TypeCol.Int
            End If
            Cols.Add(c)
        Next
        Dim Lignes As New List(Of Object())
        While Not _FmtOnly AndAlso r.Read()
            Dim v(r.FieldCount - 1) As Object
            r.GetValues(v)
            Lignes.Add(v)
        End While
        For i = 0 To Cols.Count - 1
            If Cols(i).Type <> TypeCol.Aucun Then Continue For
            Dim k = i
            Dim Valeurs = Lignes.Select(Function(l) l(k)).Where(Function(x) Not IsDBNull(x)).ToList()
            If Valeurs.Count > 0 AndAlso TypeOf Valeurs(0) Is String Then
                Cols(i).Type = TypeCol.NVarChar
                Cols(i).Taille = 4000
            ElseIf Valeurs.Count > 0 AndAlso TypeOf Valeurs(0) Is Byte() Then
                Cols(i).Type = TypeCol.VarBinaryMax
            Else ' COUNT(*), MAX(...) : int
                ' An expression with no non-null values is reported as int, whatever it computes.
                ' SQL Server types an expression from the expression itself, not from its values.
                Cols(i).Type = If(Valeurs.All(Function(x) Math.Abs(Convert.ToInt64(x)) <= Integer.MaxValue), TypeCol.Int, TypeCol.BigInt)
            End If
        Next

        Rep.Octet(&H81) ' COLMETADATA
        Rep.U16(Cols.Count)
        For Each c In Cols
            Rep.I32(0)
            Rep.Octet(If(c.Nullable, 1, 0) Or If(c.Table = "", 0, 8)) ' NULL permis ; modifiable (inconnu) si colonne de table
            Rep.Octet(0)
            Select Case c.Type
                Case TypeCol.NVarChar, TypeCol.NVarCharMax
                    Rep.Octet(&HE7)
                    Rep.U16(If(c.Type = TypeCol.NVarChar, c.Taille * 2, &HFFFF))
                    Rep.Ecrit(Collation)
                Case TypeCol.VarBinaryMax
                    Rep.Octet(&HA5)
                    Rep.U16(&HFFFF)
                ' Decimal columns are always reported as decimal(18,0), and their values are
                ' rounded to whole numbers further down. SQL Server reports the declared precision
                ' and scale and keeps the fractional digits.
                Case TypeCol.Decimal ' decimal(18,0)
                    Rep.Ecrit(New Byte() {&H6A, 9, 18, 0})
                Case Else
                    If c.Nullable Then
                        Rep.Octet(TypesN(c.Type))
                        Rep.Octet(Tailles(c.Type))
                    Else
                        Rep.Octet(TypesFixes(c.Type))
                    End If
            End Select
            Rep.BVarChar(c.Nom)
        Next
        If _Browse Then
            Dim Tables = Cols.Where(Function(x) x.Table <> "").Select(Function(x) x.Table).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            Dim t As New C_Tampon
            For Each Nom In Tables
                t.Octet(1) ' un seul nom : la table
                t.U16(Nom.Length)
                t.Texte(Nom)
            Next
            Rep.Jeton(&HA4, t) ' TABNAME
            t = New C_Tampon
            For i = 0 To Cols.Count - 1
                Dim c = Cols(i)
                Dim Autre = c.Table <> "" AndAlso c.Nom <> c.ColonneBase
                t.Octet(i + 1)
                t.Octet(Tables.FindIndex(Function(x) String.Equals(x, c.Table, StringComparison.OrdinalIgnoreCase)) + 1)
                t.Octet(If(c.Table = "", 4, 0) Or If(c.Cle, 8, 0) Or If(Autre, &H20, 0)) ' expression, clé, autre nom
                If Autre Then t.BVarChar(c.ColonneBase)
            Next
            Rep.Jeton(&HA5, t) ' COLINFO
        End If
        For Each l In Lignes
            Rep.Octet(&HD1) ' ROW
            For i = 0 To Cols.Count - 1
                EcritValeur(Rep, Cols(i), l(i))
            Next
        Next
        Fin(Rep, Jeton, Plus Or If(_FmtOnly, 0, &H10), &HC1, Lignes.Count)
    End Sub

    Private Sub EcritValeur(Rep As C_Tampon, c As C_Colonne, v As Object)
        Dim Nul = v Is Nothing OrElse IsDBNull(v)
        Select Case c.Type
            Case TypeCol.NVarChar
                If Nul Then
                    Rep.U16(&HFFFF)
                Else
                    Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Inv))
                    Rep.U16(b.Length)
                    Rep.Ecrit(b)
                End If
            Case TypeCol.NVarCharMax, TypeCol.VarBinaryMax ' PLP : longueur, un morceau, morceau vide
                If Nul Then
                    Rep.I64(-1)
                    Return
                End If
                Dim b = If(c.Type = TypeCol.VarBinaryMax, CType(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v, Inv)))
                Rep.I64(b.Length)
                If b.Length > 0 Then
                    Rep.I32(b.Length)
                    Rep.Ecrit(b)
                End If
                Rep.I32(0)
            Case TypeCol.Decimal
                If Nul Then
                    Rep.Octet(0)
                    Return
                End If
                Dim d = Decimal.Round(Convert.ToDecimal(v, Inv))
                Rep.Octet(9)
                Rep.Octet(If(d < 0, 0, 1))
                Rep.I64(CLng(Math.Abs(d)))
            Case Else
                If c.Nullable Then Rep.Octet(If(Nul, 0, Tailles(c.Type)))
                If Nul Then Return
                Select Case c.Type
                    Case TypeCol.Int
                        Rep.I32(Convert.ToInt32(v, Inv))
                    Case TypeCol.BigInt
                        Rep.I64(Convert.ToInt64(v, Inv))
                    Case TypeCol.Bit
                        Rep.Octet(If(Convert.ToBoolean(v, Inv), 1, 0))
                    Case TypeCol.DateTime ' jours depuis 1900, puis 1/300 s
                        Dim d = Convert.ToDateTime(v, Inv)
                        Dim j = (d.Date - New DateTime(1900, 1, 1)).Days
                        Dim t = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
                        If t >= 25920000 Then
                            j += 1
                            t = 0
                        End If
                        Rep.I32(j)
                        Rep.I32(CInt(t))
                End Select
        End Select
    End Sub
#End Region

#Region "Jetons"
    Private Sub Fin(Rep As C_Tampon, Jeton As Integer, Statut As Integer, Cmd As Integer, Nombre As Long)
        Rep.Octet(Jeton) ' DONE, DONEPROC ou DONEINPROC
        Rep.U16(Statut)
        Rep.U16(Cmd)
        Rep.I64(Nombre)
    End Sub

    Private Sub Erreur(Rep As C_Tampon, Numero As Integer, Classe As Byte, Texte As String)
        Dim t As New C_Tampon
        t.I32(Numero)
        t.Octet(1) ' état
        t.Octet(Classe)
        t.U16(Texte.Length)
        t.Texte(Texte)
        t.BVarChar("SqlServer")
        t.BVarChar("")
        ' The line number in the ERROR token is always 1. Real SQL Server reports the line of the
        ' failing statement within the batch.
        t.I32(1)
        Rep.Jeton(&HAA, t)
    End Sub

    Private Sub EnvChange(Rep As C_Tampon, Type As Integer, Nouveau As String, Ancien As String)
        Dim t As New C_Tampon
        t.Octet(Type)
        t.BVarChar(Nouveau)
        t.BVarChar(Ancien)
        Rep.Jeton(&HE3, t)
    End Sub

    ''' <summary>
    ''' Tampon de réponse, petit-boutiste comme TDS.
    ''' </summary>
    Private Class C_Tampon
        Inherits MemoryStream

        Public Sub Octet(b As Integer)
            WriteByte(CByte(b And &HFF))
        End Sub
        Public Sub U16(v As Integer)
            Octet(v)
            Octet(v >> 8)
        End Sub
        Public Sub I32(v As Integer)
            Ecrit(BitConverter.GetBytes(v))
        End Sub
        Public Sub I64(v As Long)
            Ecrit(BitConverter.GetBytes(v))
        End Sub
        Public Sub Ecrit(b As Byte())
            Write(b, 0, b.Length)
        End Sub
        Public Sub Texte(s As String)
            Ecrit(Encoding.Unicode.GetBytes(s))
        End Sub
        Public Sub BVarChar(s As String)
            Octet(s.Length)
            Texte(s)
        End Sub
        ''' <summary>
        ''' Un jeton à longueur sur 2 octets.
        ''' </summary>
        Public Sub Jeton(Type As Integer, Corps As C_Tampon)
            Octet(Type)
            U16(CInt(Corps.Length))
            Corps.WriteTo(Me)
        End Sub
    End Class
#End Region
End Class
