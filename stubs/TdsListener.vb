' Stand-in for the ERP's SQL Server, not the real server: a TDS listener on 127.0.0.1 that hands
' each statement with its parameters to PostgreSQL through Npgsql and answers with the rows, or
' the error, that PostgreSQL gave. It understands what SqlClient sends: PRELOGIN (no encryption),
' LOGIN7, SQL batches and RPC calls of sp_executesql with NVARCHAR parameters.
' Arguments: the port (14330) and the Npgsql connection string of the ERP database.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Module TdsListener
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}
    Dim PgConexion As String

    Sub Main(args As String())
        PgConexion = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("TDS stand-in listening on 127.0.0.1," & args(0))
        Do
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Atender, listener.AcceptTcpClient())
        Loop
    End Sub

    Sub Atender(cliente As Object)
        Try
            Using c = CType(cliente, TcpClient), red = c.GetStream(), pg As New NpgsqlConnection(PgConexion)
                Dim lector As New BinaryReader(red)
                Do
                    Dim tipo As Byte
                    Dim datos = LeerMensaje(lector, tipo)
                    If datos Is Nothing Then Exit Do
                    Dim salida As New MemoryStream
                    Dim w As New BinaryWriter(salida, Encoding.Unicode)
                    Select Case tipo
                        Case &H12 ' PRELOGIN: version 15.0, encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: any login is accepted
                            pg.Open()
                            w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
                            w.Write(CByte(&HAD)) : w.Write(CShort(1 + 4 + 1 + 10 + 4)) : w.Write(CByte(1))
                            w.Write(New Byte() {&H74, 0, 0, 4}) : w.Write(CByte(5)) : w.Write("PgTds".ToCharArray()) : w.Write(New Byte() {15, 0, 0, 0})
                            Done(w, &HFD, 0, 0)
                        Case &H1 ' SQL batch, after ALL_HEADERS
                            Dim inicio = BitConverter.ToInt32(datos, 0)
                            Ejecutar(w, pg, Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio), New Dictionary(Of String, Object), False)
                        Case &H3 ' RPC: sp_executesql with the statement, its declarations and the values
                            Dim valores As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            Dim p = BitConverter.ToInt32(datos, 0)
                            Dim largo = BitConverter.ToUInt16(datos, p)
                            ' The procedure name, or id, in front of the parameters is skipped
                            ' unread, so every RPC runs as if it were sp_executesql, whereas SQL
                            ' Server runs the procedure the call names.
                            p += If(largo = &HFFFF, 4, 2 + largo * 2) + 2
                            Dim textos As New List(Of Object)
                            While p < datos.Length
                                Dim nombre = Encoding.Unicode.GetString(datos, p + 1, datos(p) * 2)
                                p += 2 + datos(p) * 2
                                ' Only NVARCHAR parameters are taken; any other type throws here
                                ' and ends the whole connection through the Catch in Atender,
                                ' whereas SQL Server accepts every parameter type.
                                If datos(p) <> &HE7 Then Throw New NotSupportedException("RPC parameter type " & datos(p))
                                largo = BitConverter.ToUInt16(datos, p + 8)
                                p += 10
                                Dim valor As Object = If(largo = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(datos, p, largo))
                                If largo <> &HFFFF Then p += largo
                                ' The unnamed values are the statement and its declarations, and
                                ' only the statement is used, so declared parameter types are
                                ' ignored; SQL Server binds each value by its declaration.
                                If nombre = "" Then textos.Add(valor) Else valores(nombre) = valor
                            End While
                            Ejecutar(w, pg, textos(0), valores, True)
                        Case Else ' attention
                            Done(w, &HFD, &H20, 0)
                    End Select
                    Enviar(red, salida.ToArray())
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Function LeerMensaje(lector As BinaryReader, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera As Byte()
        Do
            cabecera = lector.ReadBytes(8)
            If cabecera.Length < 8 Then Return Nothing
            tipo = cabecera(0)
            mensaje.Write(lector.ReadBytes(cabecera(2) * 256 + cabecera(3) - 8))
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Sub Enviar(red As Stream, datos As Byte())
        Dim p = 0, paquete As Byte = 1
        Do
            Dim n = Math.Min(4088, datos.Length - p)
            red.Write(New Byte() {4, If(p + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And &HFF, 0, 0, paquete, 0})
            red.Write(datos, p, n)
            p += n : paquete = CByte((paquete + 1) Mod 256)
        Loop While p < datos.Length
    End Sub

    ''' <summary>T-SQL that the plug-in sends, in PostgreSQL's words: Exec of a procedure and aliases in single quotes.</summary>
    Function Traducir(texto As String) As String
        Dim m = Regex.Match(texto, "^\s*exec(?:ute)?\s+([\w.]+)\s*(.*?)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then texto = "SELECT * FROM " & m.Groups(1).Value & "(" & m.Groups(2).Value & ")"
        Return Regex.Replace(texto, "(?<=[\w)]\s+)'(\w+)'(?=\s*(,|\bfrom\b|$))", """$1""", RegexOptions.IgnoreCase)
    End Function

    Sub Ejecutar(w As BinaryWriter, pg As NpgsqlConnection, texto As String, valores As Dictionary(Of String, Object), rpc As Boolean)
        Dim cmd As New NpgsqlCommand With {.Connection = pg}
        Dim posiciones As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' @name becomes $n, outside string literals; the values go untyped, so PostgreSQL reads them as the column needs.
        cmd.CommandText = Regex.Replace(Traducir(texto), "'[^']*'|@(\w+)",
            Function(m)
                If Not m.Groups(1).Success OrElse Not valores.ContainsKey(m.Value) Then Return m.Value
                If Not posiciones.ContainsKey(m.Value) Then
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = valores(m.Value), .NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown})
                    posiciones(m.Value) = cmd.Parameters.Count
                End If
                Return "$" & posiciones(m.Value)
            End Function)
        Try
            Using r = cmd.ExecuteReader()
                Do
                    If r.FieldCount > 0 Then
                        ' Each column is sent as BIGINT (INTN 8), FLOAT (FLTN 8) or NVARCHAR(MAX).
                        Dim tipos(r.FieldCount - 1) As Byte
                        w.Write(CByte(&H81)) : w.Write(CShort(r.FieldCount))
                        For i = 0 To r.FieldCount - 1
                            Select Case Type.GetTypeCode(r.GetFieldType(i))
                                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : tipos(i) = &H26
                                ' Decimal columns go out as FLOAT, so SqlClient gives a Double
                                ' where SQL Server would send a decimal and SqlClient would give a
                                ' Decimal.
                                Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single : tipos(i) = &H6D
                                Case Else : tipos(i) = &HE7
                            End Select
                            w.Write(0) : w.Write(CShort(1)) : w.Write(tipos(i))
                            If tipos(i) = &HE7 Then w.Write(UShort.MaxValue) : w.Write(Collation) Else w.Write(CByte(8))
                            w.Write(CByte(r.GetName(i).Length)) : w.Write(r.GetName(i).ToCharArray())
                        Next
                        Dim filas = 0L
                        While r.Read()
                            w.Write(CByte(&HD1))
                            For i = 0 To r.FieldCount - 1
                                Dim v = r.GetValue(i)
                                Select Case tipos(i)
                                    Case &H26
                                        If IsDBNull(v) Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                                    Case &H6D
                                        If IsDBNull(v) Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                                    Case Else ' NVARCHAR(MAX): total length, one chunk, terminator
                                        If IsDBNull(v) Then w.Write(ULong.MaxValue) : Continue For
                                        Dim s = Convert.ToString(v, CultureInfo.InvariantCulture)
                                        w.Write(CLng(s.Length * 2))
                                        If s <> "" Then w.Write(s.Length * 2) : w.Write(s.ToCharArray())
                                        w.Write(0)
                                End Select
                            Next
                            filas += 1
                        End While
                        Done(w, If(rpc, &HFF, &HFD), &H11, filas)
                    End If
                Loop While r.NextResult()
                Done(w, If(rpc, &HFE, &HFD), If(r.RecordsAffected >= 0, &H10, 0), Math.Max(r.RecordsAffected, 0))
            End Using
        Catch ex As Exception
            ' PostgreSQL's error as a SQL Server error of severity 16, so that SqlClient throws SqlException.
            w.BaseStream.SetLength(0)
            Dim mensaje = ex.Message
            w.Write(CByte(&HAA)) : w.Write(CShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + 1 + 4))
            ' Every error gets number 50000 and state 1, where SQL Server reports the error's own
            ' number and state.
            w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CShort(mensaje.Length)) : w.Write(mensaje.ToCharArray()) : w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(0)
            Done(w, If(rpc, &HFE, &HFD), 2, 0)
        End Try
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, estado As Short, filas As Long)
        w.Write(token) : w.Write(estado) : w.Write(CShort(0)) : w.Write(filas)
    End Sub
End Module
