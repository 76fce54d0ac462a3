' STAND-IN, NOT A SQL SERVER. It replaces, for tests and tries on this machine, the SQL Server
' that holds the IVTI catalogue, which can't be had here. It listens on 127.0.0.1, accepts any
' login, and speaks only the part of TDS that Mono's SqlClient uses for VLAN: PRELOGIN (with no
' encryption), LOGIN7 and SQL batches. Each batch runs on an in-memory SQLite database loaded at
' start from the SQL files named on the command line, and its rows, or SQLite's error, are the
' answer.
'
' Use: dotnet run --project stubs/SqlServer -- src/IVTI.sql tests/IVTI-muestra.sql
Module Program

    ' The port that the setting CadenaConexionEscritura names (src/App.config).
    Const Puerto As Integer = 1433
    ' Payload of an answer packet: 4096 bytes less the 8-byte header.
    Const MaxDatosPaquete As Integer = 4088

    ' The program and server name given at login and in errors.
    Const Nombre As String = "IVTI"

    Private Base As SqliteConnection

    Sub Main(args As String())
        Base = New SqliteConnection("Data Source=:memory:")
        Base.Open()
        For Each fichero In args
            Using orden = Base.CreateCommand()
                orden.CommandText = File.ReadAllText(fichero)
                orden.ExecuteNonQuery()
            End Using
        Next

        Dim escucha As New TcpListener(IPAddress.Loopback, Puerto)
        escucha.Start()
        Console.WriteLine("Escuchando en 127.0.0.1:" & Puerto)
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Task.Run(Sub() Atender(cliente))
        Loop
    End Sub

    Private Sub Atender(cliente As TcpClient)
        Using cliente
            Dim flujo = cliente.GetStream()
            Try
                Do
                    Dim tipo As Byte
                    Dim mensaje = LeerMensaje(flujo, tipo)
                    Select Case tipo
                        Case &H12 : Enviar(flujo, Prelogin())
                        Case &H10 : Enviar(flujo, LoginAck())
                        Case &H1
                            ' ALL_HEADERS comes first, its own length in its first 4 bytes.
                            Dim cabeceras = BitConverter.ToInt32(mensaje, 0)
                            Enviar(flujo, Lote(Encoding.Unicode.GetString(mensaje, cabeceras, mensaje.Length - cabeceras)))
                    End Select
                Loop
            Catch ex As EndOfStreamException
                ' The client closed the connection.
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Reads one message, which may span several packets, and gives its type and payload.
    Private Function LeerMensaje(flujo As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            flujo.ReadExactly(cabecera)
            tipo = cabecera(0)
            Dim datos(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            flujo.ReadExactly(datos)
            mensaje.Write(datos)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    ' Sends an answer as tabular result packets (type 0x04), the last one marked end of message.
    Private Sub Enviar(flujo As Stream, respuesta As Byte())
        Dim desde = 0
        Do
            Dim trozo = Math.Min(MaxDatosPaquete, respuesta.Length - desde)
            Dim largo = trozo + 8
            Dim fin As Byte = If(desde + trozo = respuesta.Length, 1, 0)
            flujo.Write(New Byte() {4, fin, CByte(largo >> 8), CByte(largo And 255), 0, 0, 1, 0})
            flujo.Write(respuesta, desde, trozo)
            desde += trozo
        Loop Until desde = respuesta.Length
    End Sub

    Private Function Prelogin() As Byte()
        ' VERSION, ENCRYPTION = not supported, INSTOPT, THREADID (empty) and MARS = off.
        Dim opciones = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim salida As New MemoryStream
        Dim desplazamiento = opciones.Length * 5 + 1
        For i = 0 To opciones.Length - 1
            salida.Write(New Byte() {CByte(i), CByte(desplazamiento >> 8), CByte(desplazamiento And 255), 0, CByte(opciones(i).Length)})
            desplazamiento += opciones(i).Length
        Next
        salida.WriteByte(&HFF)
        For Each opcion In opciones
            salida.Write(opcion)
        Next
        Return salida.ToArray()
    End Function

    Private Function LoginAck() As Byte()
        Dim salida As New MemoryStream
        Dim w As New BinaryWriter(salida)
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + 2 * Nombre.Length + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        EscribirBVarchar(w, Nombre)
        w.Write(New Byte() {15, 0, 7, 208})
        EscribirDone(w, 0, 0)
        Return salida.ToArray()
    End Function

    ' Runs the statement on SQLite and answers with its columns and rows, or with SQLite's error.
    Private Function Lote(sql As String) As Byte()
        Dim salida As New MemoryStream
        Dim w As New BinaryWriter(salida)
        Dim nombres As New List(Of String)
        Dim tipos As New List(Of String)
        Dim filas As New List(Of Object())
        Try
            SyncLock Base
                Using orden = Base.CreateCommand()
                    orden.CommandText = sql
                    Using lector = orden.ExecuteReader()
                        For i = 0 To lector.FieldCount - 1
                            nombres.Add(lector.GetName(i))
                            tipos.Add(lector.GetDataTypeName(i))
                        Next
                        While lector.Read()
                            Dim fila(lector.FieldCount - 1) As Object
                            lector.GetValues(fila)
                            filas.Add(fila)
                        End While
                    End Using
                End Using
            End SyncLock
        Catch ex As SqliteException
            EscribirError(w, ex.Message)
            EscribirDone(w, 2, 0)
            Return salida.ToArray()
        End Try

        If nombres.Count > 0 Then
            ' A column of an integer type goes as INTN, any other as NVARCHAR, with or without rows.
            Dim enteros = tipos.Select(Function(t) t.ToUpperInvariant().Contains("INT")).ToArray()
            w.Write(CByte(&H81))
            w.Write(CUShort(nombres.Count))
            For c = 0 To nombres.Count - 1
                w.Write(0UI)
                w.Write(CUShort(1))
                If enteros(c) Then
                    w.Write(New Byte() {&H26, 8})
                Else
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(New Byte() {9, 4, &HD0, 0, &H34})
                End If
                EscribirBVarchar(w, nombres(c))
            Next
            For Each fila In filas
                w.Write(CByte(&HD1))
                For c = 0 To nombres.Count - 1
                    If enteros(c) Then
                        If TypeOf fila(c) Is DBNull Then
                            w.Write(CByte(0))
                        Else
                            w.Write(CByte(8))
                            w.Write(CLng(fila(c)))
                        End If
                    ElseIf TypeOf fila(c) Is DBNull Then
                        w.Write(&HFFFFUS)
                    Else
                        Dim texto = Encoding.Unicode.GetBytes(Convert.ToString(fila(c), Globalization.CultureInfo.InvariantCulture))
                        w.Write(CUShort(texto.Length))
                        w.Write(texto)
                    End If
                Next
            Next
        End If
        EscribirDone(w, &H10, filas.Count)
        Return salida.ToArray()
    End Function

    Private Sub EscribirDone(w As BinaryWriter, estado As UShort, filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(CUShort(0))
        w.Write(filas)
    End Sub

    Private Sub EscribirError(w As BinaryWriter, mensaje As String)
        Dim texto = Encoding.Unicode.GetBytes(mensaje)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + texto.Length + 1 + 2 * Nombre.Length + 1 + 4))
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(mensaje.Length))
        w.Write(texto)
        EscribirBVarchar(w, Nombre)
        w.Write(CByte(0))
        w.Write(1)
    End Sub

    ' A string as TDS's B_VARCHAR: its length in characters in one byte, then UTF-16.
    Private Sub EscribirBVarchar(w As BinaryWriter, texto As String)
        w.Write(CByte(texto.Length))
        w.Write(Encoding.Unicode.GetBytes(texto))
    End Sub
End Module
