' Looks up an IPv4 address, a host name or a VLAN number in a SQL Server catalogue of VLANs and
' prints each matching network, the firewalls attached to it and, on request, the servers
' registered in it along with their ping results. Main reads the command line and picks one of two
' paths. In file mode (-f), each line of a text file is checked separately. Otherwise the first
' argument is classed as a host name, an IP address or a VLAN number. Addresses are turned into
' 32-character bit strings by ConvertirABinario so that SQL text comparison can test whether an
' address falls in a network's range. Every query goes through the shared connection
' OConn_IVTI_rw, which is opened by ConexionOrdenada_IVTI_rw, and fills named tables in the shared
' dataset OMiDataSetIvti, so each table must be cleared before it is reused.
Imports System.Net.NetworkInformation
Imports System.Net.Dns
Imports System.Net
Imports System.ComponentModel

Module Module1

    ''' <summary>
    ''' Single connection shared by every query in the module; P_Conexion_IVTI_rw creates it on
    ''' first use and can leave it closed if Open fails.
    ''' </summary>
    Public OConn_IVTI_rw As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Holds the tables "VLANs", "Firewalls" and "ListaHosts"; Fill appends rows to an existing
    ''' table, which is why those tables are cleared before each refill.
    ''' </summary>
    Public OMiDataSetIvti As New DataSet
    ''' <summary>
    ''' Text of the most recently built query, reused by Main and CompAutOp.
    ''' </summary>
    Public SSql As String
    ''' <summary>
    ''' User code that CompAutOp counts authorisation rows for.
    ''' </summary>
    Public CodUsuario As Integer
    ''' <summary>
    ''' Three slots, indices 0 to 2, written by RunWorkerCompleted at PosIPs.Posicion and by
    ''' NuevaConsultaDNS at Contador; any other index throws.
    ''' </summary>
    Public ResultadosDNS(2) As String
    ''' <summary>
    ''' Slot index used by NuevaConsultaDNS; CompAutOp declares a local of the same name that hides
    ''' this field.
    ''' </summary>
    Public Contador As Integer
    ''' <summary>
    ''' Its DoWork and RunWorkerCompleted handlers below pass a PosIPs object from the background
    ''' lookup back to ResultadosDNS.
    ''' </summary>
    Private WithEvents BackgroundWorker1 As New BackgroundWorker
    Public Sub Main()

        ' GetCommandLineArgs puts the executable path at index 0, so the first user argument is
        ' args(1) and a Count of 1 means nothing was given.
        Dim args() As String = System.Environment.GetCommandLineArgs
        Dim EsIP As Boolean = False
        Dim DirIPBinaria As String = ""
        Dim EsHostname As Boolean = False
        Dim DirIPDec As String = ""
        Dim PosFinNombre As String = ""


        ' With no user argument, the usage text is printed and the process ends.
        If args.Count <= 1 Then
            Console.WriteLine()
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("Indique VLAN, Red, IP o Nombre de un Servidor registrado.")
            Console.ResetColor()
            Console.WriteLine()
            Console.WriteLine("Uso:")
            Console.WriteLine("   vlan (vlan,red,ip,nombre_host) [-l] [-p]")
            Console.WriteLine("   vlan -f nombrefichero")
            Console.WriteLine()
            Console.WriteLine("Parámetros:")
            Console.WriteLine("   -l                    Lista las IPs de los SERVIDORES en la vlan buscada")
            Console.WriteLine("   -p                    Hace Ping a las IPs de los SERVIDORES en la vlan buscada")
            Console.WriteLine("   -f ""nombrefichero""    Lista VLANs de la lista de IPs del fichero")
            Console.WriteLine()
            Console.WriteLine()
            Console.ForegroundColor = ConsoleColor.Blue
            Console.WriteLine("Desarrollado por:")
            Console.WriteLine("  Unidad de Servidores y Almacenamiento, Área de Sistemas")
            Console.WriteLine("  Dirección de Producción y Gestión de Infraestructuras")
            Console.WriteLine("  Pedro Ejemplo Ruiz")
            Console.WriteLine("  Versión: 1.0.20190912")
            Console.ResetColor()
            End
        End If

        ' Opciones_VLANS turns on the per-VLAN server listing; PingIP also pings each listed
        ' server.
        Dim Opciones_VLANS As Boolean = False
        Dim ListaIP As Boolean = True
        Dim PingIP As Boolean = False
        Dim ListaIPFichero As Boolean = False
        Dim Respuesta As String
        Dim FichIPs As String = ""
        Dim VLANsOrigen3C As Boolean = False
        Dim VLANsOrigenJC As Boolean = False

        'leer parámetros
        If args.Count >= 3 Then
            ' Options are read only when there are at least two user arguments, and the scan
            ' starts at index 1, so args(1) is also tested as a flag. For example, "vlan -f
            ' ips.txt" gives Count 3, finds -f at i = 1 and sets FichIPs to "ips.txt".
            For i As Integer = 1 To args.Count - 1

                If UCase(args(i)) = "-L" Then
                    Opciones_VLANS = True
                End If

                If UCase(args(i)) = "-LISTIP" Then
                    ListaIP = True
                End If

                ' -p implies -l, because pinging works on the server list.
                If (UCase(args(i)) = "-LP" Or UCase(args(i)) = "-P") Then
                    Opciones_VLANS = True
                    PingIP = True
                End If

                If UCase(args(i)) = "-F" Then
                    ListaIPFichero = True
                    ' When -f is the last argument there is no file name to take, so FichIPs stays
                    ' empty and fails the File.Exists check below.
                    If ((i + 1) < args.Count) Then
                        FichIPs = args(i + 1)
                    End If
                End If

                ' The location flags cancel each other, so whichever appears last on the command
                ' line wins; they only narrow the query by VLAN number.
                If (UCase(args(i)) = "-3C" Or UCase(args(i)) = "-TC" Or UCase(args(i)) = "-E-3600") Then
                    VLANsOrigen3C = True
                    VLANsOrigenJC = False
                End If

                If (UCase(args(i)) = "-JC") Then
                    VLANsOrigen3C = False
                    VLANsOrigenJC = True
                End If

            Next
        End If

        ' File mode handles every line of the file and then ends the process, so the
        ' single-argument path below never runs in this mode.
        If ListaIPFichero Then
            If IO.File.Exists(FichIPs) = False Then
                Console.Write("El fichero " & FichIPs & " no existe")
                Console.WriteLine()
                End
            End If
            Dim IPv4_Hostname_txt As String
            Dim File_Reader As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(FichIPs)
            Dim LineaEsHostname As Boolean

            ' ReadLine returns Nothing at end of file. The body then runs once more with Nothing,
            ' which VB's Trim turns into an empty string, so the host and IP branches are skipped
            ' and the loop test stops the loop.
            Do
                IPv4_Hostname_txt = File_Reader.ReadLine()

                LineaEsHostname = False

                Dim IP_Obtenida_En_DNS As String

                IP_Obtenida_En_DNS = ""

                'Comprobar si es nombre de Host
                If IsNumeric(Mid(Trim(IPv4_Hostname_txt), 1, 1)) = False And Len(Trim(IPv4_Hostname_txt)) > 0 Then
                    Try

                        Dim anfitrion As IPHostEntry = System.Net.Dns.GetHostEntry(Trim(IPv4_Hostname_txt))
                        ' The catalogue holds IPv4 addresses only, so IPv6 answers are set aside.
                        anfitrion.AddressList = anfitrion.AddressList.Where(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork).ToArray
                        ' With no IPv4 answer the line is reported and Continue Do moves to the
                        ' loop test, which reads the next line.
                        If anfitrion.AddressList.Count > 0 Then



                            ' Only the first IPv4 address returned by DNS is used.
                            IP_Obtenida_En_DNS = anfitrion.AddressList(0).ToString

                            EsIP = True
                            DirIPBinaria = ConvertirABinario(anfitrion.AddressList(0).ToString)
                            DirIPDec = anfitrion.AddressList(0).ToString


                            Dim tfor As Integer
                            For tfor = 0 To 18 - Len(IPv4_Hostname_txt)
                                PosFinNombre += " "
                            Next


                        Else
                            Console.WriteLine("******************************")
                            Console.WriteLine("Nombre:             " & Trim(IPv4_Hostname_txt))
                            Console.ForegroundColor = System.ConsoleColor.Red
                            Console.WriteLine("                    No encontrado en DNS")
                            Console.ResetColor()
                            Console.WriteLine("******************************")
                            Console.WriteLine("")

                            IP_Obtenida_En_DNS = ""
                            Continue Do

                        End If

                        ' Set only after a successful resolution; the error paths skip it through
                        ' Continue Do, so the IP branch below is reached only for lines that start
                        ' with a digit.
                        LineaEsHostname = True
                    Catch ex As Exception
                        Console.WriteLine("******************************")
                        Console.WriteLine("Nombre:             " & Trim(IPv4_Hostname_txt))
                        Console.ForegroundColor = System.ConsoleColor.Red
                        Console.WriteLine("                    Nombre de Host no encontrado. " & ex.Message)
                        Console.ResetColor()
                        Console.WriteLine("******************************")
                        Console.WriteLine()
                        IP_Obtenida_En_DNS = ""
                        ' A failed lookup moves on to the next line without querying the
                        ' catalogue.
                        EsIP = False
                        Continue Do
                    End Try
                Else
                    LineaEsHostname = False
                End If

                ' Blank lines skip both the parse and the query.
                If Trim(IPv4_Hostname_txt) <> "" Then
                    If LineaEsHostname Then

                    Else
                        Try
                            ' Parse is used only to validate the line; a parse error reports the
                            ' line and moves on to the next one.
                            Dim UnaIP As IPAddress = System.Net.IPAddress.Parse(Trim(IPv4_Hostname_txt))
                            DirIPBinaria = ConvertirABinario(Trim(IPv4_Hostname_txt))
                        Catch ex As Exception
                            Console.ForegroundColor = System.ConsoleColor.Red
                            Console.WriteLine("Dirección IP no válida: " & Trim(IPv4_Hostname_txt))
                            Console.WriteLine()
                            Console.ResetColor()
                            Continue Do
                        End Try

                    End If
                    ' Reopens the shared connection if an earlier step left it closed.
                    Call ConexionOrdenada_IVTI_rw()

                    SSql = "SELECT T_VLAN.*, " &
                                       "T_UBICACIONESSAP.Nombre_Ubicacion_txt " &
                                       "FROM T_VLAN " &
                                       "INNER JOIN T_UBICACIONESSAP " &
                                       "ON T_VLAN.Cod_UbicacionesSap_txt=T_UBICACIONESSAP.Cod_UbicacionSAP_txt " &
                                       "where IP_RED_binario_txt<='" & DirIPBinaria &
                                       "' AND  IP_Host_U_txt>='" & DirIPBinaria & "' ORDER BY IP_RED_BINARIO_TXT"
                    Dim MiAdaptadorFichero As New System.Data.SqlClient.SqlDataAdapter(SSql, OConn_IVTI_rw)
                    Try
                        ' On the first line the table does not exist yet, so Tables("VLANs") is
                        ' Nothing, Clear throws and the exception is swallowed. Later lines need
                        ' the clear, because without it Fill would append and the count of 1 below
                        ' would fail.
                        OMiDataSetIvti.Tables("VLANs").Clear()
                    Catch ex As Exception

                    End Try
                    MiAdaptadorFichero.Fill(OMiDataSetIvti, "VLANs")

                    ' Exactly one matching network is required; zero rows and overlapping rows
                    ' both lead to the "not in catalogue" message.
                    If OMiDataSetIvti.Tables("VLANs").Rows.Count = 1 Then
                        Console.WriteLine("******************************")



                        If LineaEsHostname Then
                            Console.WriteLine("Nombre:             " & IPv4_Hostname_txt)
                            Console.WriteLine("IP:                 " & IP_Obtenida_En_DNS)
                        Else
                            Console.WriteLine("IP:                 " & IPv4_Hostname_txt)
                        End If

                        If PingIP Then
                            Dim Hacer_Ping As Ping
                            Hacer_Ping = New Ping
                            ' Pings the text of the line itself, so a host name is resolved again
                            ' by Ping rather than reusing IP_Obtenida_En_DNS.
                            Respuesta = Hacer_Ping.Send(Trim(IPv4_Hostname_txt)).Status.ToString
                            ' Compares the IPStatus name as text, so only a status of Success is
                            ' shown in green.
                            If Respuesta = "Success" Then
                                Console.ForegroundColor = System.ConsoleColor.Green
                            Else
                                Console.ForegroundColor = System.ConsoleColor.Red
                            End If
                            Console.WriteLine("Ping:               " & Respuesta)
                            Console.ResetColor()
                        End If
                        Console.WriteLine()
                        Console.WriteLine("VLAN:               " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("vlan_id_int").ToString)
                        Console.WriteLine("Cod. Ubicación:     " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("Cod_UbicacionesSap_txt").ToString)
                        Console.WriteLine("Nombre Ubicación:   " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("Nombre_Ubicacion_txt").ToString)
                        Console.WriteLine("Descripción:        " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("DESCRIPCION_txt").ToString)
                        Console.WriteLine("")
                        Console.WriteLine("RED:                " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("IP_RED_txt").ToString)
                        Console.WriteLine("Máscara CIDR:       " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("MASK_cidr_int").ToString)
                        Console.WriteLine("Máscara Dec:        " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("MASK_txt").ToString)
                        Console.WriteLine("")
                        Console.WriteLine("Primer Host:        " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("IP_DEC_Host_P_txt").ToString)
                        Console.WriteLine("Último Host:        " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("IP_DEC_Host_U_txt").ToString)
                        Console.WriteLine("Broadcast:          " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("IP_DEC_Broadcast_txt").ToString)
                        Console.WriteLine("")
                        Console.WriteLine("Default Gateway:    " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("DefaultGateway_txt").ToString)
                        Console.WriteLine("Backup Gateway:     " & OMiDataSetIvti.Tables("VLANs").Rows(0).Item("BackupGateway_txt").ToString)
                        Console.WriteLine("******************************")
                        Console.WriteLine("")

                    Else
                        Console.WriteLine("******************************")
                        Console.WriteLine("IP:                 " & IPv4_Hostname_txt)
                        Console.ForegroundColor = System.ConsoleColor.Red
                        Console.WriteLine("                    No pertenece al Catálogo de VLANs de Agencia Ejemplo")
                        Console.ResetColor()
                        Console.WriteLine("******************************")
                        Console.WriteLine("")
                    End If

                End If
            Loop While IPv4_Hostname_txt IsNot Nothing

            End
        End If

        ' Single-argument mode: a first character that is not a digit means a host name, and only
        ' its first IPv4 address is used.
        If Not IsNumeric(Mid(args(1), 1, 1)) Then
            'Comprobar si es nombre de Host
            Try

                Dim anfitrion As IPHostEntry = System.Net.Dns.GetHostEntry(args(1))
                ' The catalogue holds IPv4 addresses only, so IPv6 answers are set aside.
                anfitrion.AddressList = anfitrion.AddressList.Where(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork).ToArray
                If anfitrion.AddressList.Count > 0 Then

                    EsIP = True
                    DirIPBinaria = ConvertirABinario(anfitrion.AddressList(0).ToString)
                    DirIPDec = anfitrion.AddressList(0).ToString


                    Dim tfor As Integer
                    ' Pads the name so the address that follows lines up. The loop runs 19 − n
                    ' times for a name of n characters, so "srv01" gets 14 spaces; names of 19 or
                    ' more characters get none.
                    For tfor = 0 To 18 - Len(args(1))
                        PosFinNombre += " "
                    Next
                Else
                    Console.WriteLine("Nombre de Host no encontrado.")
                    End
                End If

                EsHostname = True
            Catch ex As Exception
                Console.WriteLine("Nombre de Host no encontrado. " & ex.Message)
                End
            End Try
        Else
            'es un número: ¿Debe ser IP o nº de VLAN?

            Dim UnaIP As IPAddress
            If args(1).Length >= 5 Then
                If InStr(args(1), "/") <> 0 Then
                    args(1) = Mid(args(1), 1, InStr(args(1), "/") - 1)
                End If
                Try
                    UnaIP = System.Net.IPAddress.Parse(args(1))
                    EsIP = True
                    DirIPBinaria = ConvertirABinario(args(1))
                Catch ex As Exception
                    Console.WriteLine("Dirección IP no válida")
                    End
                End Try
            Else
                ' A short argument only has to pass IsNumeric, and it is placed into the query
                ' text as written.
                If Not IsNumeric(args(1)) Then
                    Console.WriteLine("Código de VLAN no válido")
                    End
                End If
            End If
        End If

        Call ConexionOrdenada_IVTI_rw()
        Dim MiAdaptadorIvti As System.Data.SqlClient.SqlDataAdapter

        ' Lookups run only when the connection ended up open; otherwise only the connection
        ' message is printed.
        If OConn_IVTI_rw.State = ConnectionState.Open Then

            ' EsIP False means a VLAN number. The base query matches vlan_id_int, and each
            ' location flag swaps in a query that also filters on a fixed location code, so one
            ' VLAN number can return one row per location.
            If EsIP = False Then
                SSql = "SELECT T_VLAN.*, " &
                                   "T_UBICACIONESSAP.Nombre_Ubicacion_txt " &
                                   "FROM T_VLAN " &
                                   "INNER JOIN T_UBICACIONESSAP " &
                                   "ON T_VLAN.Cod_UbicacionesSap_txt=T_UBICACIONESSAP.Cod_UbicacionSAP_txt " &
                                   "where vlan_id_int= " & args(1) & " ORDER BY IP_RED_BINARIO_TXT"
                If VLANsOrigen3C Then
                    SSql = "SELECT T_VLAN.*, " &
                                       "T_UBICACIONESSAP.Nombre_Ubicacion_txt " &
                                       "FROM T_VLAN " &
                                       "INNER JOIN T_UBICACIONESSAP " &
                                       "ON T_VLAN.Cod_UbicacionesSap_txt=T_UBICACIONESSAP.Cod_UbicacionSAP_txt " &
                                       "where vlan_id_int= " & args(1) & " and cod_ubicacionessap_txt='E-3600' ORDER BY IP_RED_BINARIO_TXT"
                End If
                If VLANsOrigenJC Then
                    SSql = "SELECT T_VLAN.*, " &
                                       "T_UBICACIONESSAP.Nombre_Ubicacion_txt " &
                                       "FROM T_VLAN " &
                                       "INNER JOIN T_UBICACIONESSAP " &
                                       "ON T_VLAN.Cod_UbicacionesSap_txt=T_UBICACIONESSAP.Cod_UbicacionSAP_txt " &
                                       "where vlan_id_int= " & args(1) & " and cod_ubicacionessap_txt='E-2978' ORDER BY IP_RED_BINARIO_TXT"
                End If
            Else
                ' Same range test by bit string as in file mode.
                SSql = "SELECT T_VLAN.*, " &
                                  "T_UBICACIONESSAP.Nombre_Ubicacion_txt " &
                                  "FROM T_VLAN " &
                                  "INNER JOIN T_UBICACIONESSAP " &
                                  "ON T_VLAN.Cod_UbicacionesSap_txt=T_UBICACIONESSAP.Cod_UbicacionSAP_txt " &
                                  "where IP_RED_binario_txt<='" & DirIPBinaria &
                                  "' AND  IP_Host_U_txt>='" & DirIPBinaria & "' ORDER BY IP_RED_BINARIO_TXT"
            End If

            MiAdaptadorIvti = New System.Data.SqlClient.SqlDataAdapter(SSql, OConn_IVTI_rw)

            ' The table is filled only once on this path, so it is not cleared first.
            MiAdaptadorIvti.Fill(OMiDataSetIvti, "VLANs")

            ' For each matching network, prints its details, then its firewalls, then optionally
            ' its servers.
            For FilaVLAN = 0 To OMiDataSetIvti.Tables("VLANs").Rows.Count - 1
                Console.WriteLine("")
                Console.WriteLine("******************************")

                ' Only a host-name lookup prints the "name: address" header, using the padding
                ' built earlier.
                If EsHostname Then
                    Console.WriteLine(args(1) & ":" & PosFinNombre & DirIPDec)
                    Console.WriteLine("")
                End If

                Console.WriteLine("VLAN:               " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("vlan_id_int").ToString)
                Console.WriteLine("Cod. Ubicación:     " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("Cod_UbicacionesSap_txt").ToString)
                Console.WriteLine("Nombre Ubicación:   " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("Nombre_Ubicacion_txt").ToString)
                Console.WriteLine("Descripción:        " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("DESCRIPCION_txt").ToString)
                Console.WriteLine("")
                Console.WriteLine("RED:                " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("IP_RED_txt").ToString)
                Console.WriteLine("Máscara CIDR:       " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("MASK_cidr_int").ToString)
                Console.WriteLine("Máscara Dec:        " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("MASK_txt").ToString)
                Console.WriteLine("")
                Console.WriteLine("Primer Host:        " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("IP_DEC_Host_P_txt").ToString)
                Console.WriteLine("Último Host:        " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("IP_DEC_Host_U_txt").ToString)
                Console.WriteLine("Broadcast:          " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("IP_DEC_Broadcast_txt").ToString)
                Console.WriteLine("")
                Console.WriteLine("Default Gateway:    " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("DefaultGateway_txt").ToString)
                Console.WriteLine("Backup Gateway:     " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("BackupGateway_txt").ToString)

                Dim ComplementoLinea1 As String
                Dim ContLinea1 As String
                Dim ContLinea2 As String
                Dim EspaciosEn As String
                Dim AliasDatos As String

                Try
                    ' Cleared for each network; on the first pass the table is missing, so Clear
                    ' throws and the exception is swallowed.
                    OMiDataSetIvti.Tables("Firewalls").Clear()
                Catch ex As Exception

                End Try

                ' Firewalls and servers are keyed on Cod_VLAN_int, the row key, rather than on the
                ' VLAN number the user typed.
                SSql = "select 
			                    t3.Nombre_Origen_Firewall as firewall,
			                    t2.[Interface_Firewall] as Interface,
			                    t2.[Tipo_Firewall] as Tipo,
			                    t2.fecha_info
	                    from [T_Firewall_VLAN] t2 			                    
		                    inner join T_Firewalls t3
			                    on t2.cod_firewall=t3.[Cod_Firewall]
                        where t2.Cod_VLAN_int=" & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("Cod_VLAN_int").ToString


                MiAdaptadorIvti = New System.Data.SqlClient.SqlDataAdapter(SSql, OConn_IVTI_rw)

                MiAdaptadorIvti.Fill(OMiDataSetIvti, "Firewalls")

                If OMiDataSetIvti.Tables("Firewalls").Rows.Count > 0 Then
                    Console.WriteLine("")
                    Console.WriteLine("****")
                    ' The firewall count is printed only when more than one firewall is attached.
                    If OMiDataSetIvti.Tables("Firewalls").Rows.Count > 1 Then
                        Console.WriteLine("Nº de Firewalls:    " & OMiDataSetIvti.Tables("Firewalls").Rows.Count.ToString)
                    End If
                    For FilaFirewall = 0 To OMiDataSetIvti.Tables("Firewalls").Rows.Count - 1
                        Console.WriteLine("")
                        Console.WriteLine("Firewall:           " & OMiDataSetIvti.Tables("Firewalls").Rows(FilaFirewall).Item("firewall").ToString)
                        Console.WriteLine("Interface:          " & OMiDataSetIvti.Tables("Firewalls").Rows(FilaFirewall).Item("Interface").ToString)
                        Console.WriteLine("Fecha Sinc.:        " & OMiDataSetIvti.Tables("Firewalls").Rows(FilaFirewall).Item("Fecha_info").ToString)
                    Next
                    Console.WriteLine("****")
                End If



                Console.WriteLine("******************************")
                Console.WriteLine("")

                ' The server listing runs with -l or -p.
                If Opciones_VLANS Then
                    Dim ContHosts As Integer
                    Try
                        OMiDataSetIvti.Tables("ListaHosts").Clear()
                    Catch ex As Exception

                    End Try

                    ' Ordering by ipbin_txt lists servers in ascending address order, given the
                    ' fixed-width bit-string encoding.
                    SSql = "select hostname_txt, aliascompleto_txt, ip_txt,[NOMBRE_COMPLETO_txt] from [V_AP02_Host-IP_4_Consola] where Cod_VLAN_int= " & OMiDataSetIvti.Tables("VLANs").Rows(FilaVLAN).Item("Cod_VLAN_int").ToString & " order by ipbin_txt "

                    MiAdaptadorIvti = New System.Data.SqlClient.SqlDataAdapter(SSql, OConn_IVTI_rw)

                    MiAdaptadorIvti.Fill(OMiDataSetIvti, "ListaHosts")

                    ContHosts = OMiDataSetIvti.Tables("ListaHosts").Rows.Count
                    For i As Integer = 0 To ContHosts - 1

                        '                    hostname_txt, aliascompleto_txt, ip_txt
                        AliasDatos = OMiDataSetIvti.Tables("ListaHosts").Rows(i).Item("AliasCompleto_txt").ToString
                        If PingIP Then
                            ' Aliases starting with NFS or NICM, checked without regard to case,
                            ' are not pinged, except those starting with NICMVH, which get a
                            ' second skip message. For example, "nicm02" gets the NFS text and
                            ' "NICMVH01" gets the other one.
                            If (UCase(Left(AliasDatos, 3)) = "NFS" Or UCase(Left(AliasDatos, 4)) = "NICM") And UCase(Left(AliasDatos, 6)) <> "NICMVH" Then
                                Respuesta = "No se realiza Ping (NFS)"
                            ElseIf UCase(Left(AliasDatos, 6)) = "NICMVH" Then
                                Respuesta = "No se realiza Ping (VMware vMotion)"
                            Else
                                Dim Hacer_Ping As Ping
                                Hacer_Ping = New Ping
                                Respuesta = Hacer_Ping.Send(OMiDataSetIvti.Tables("ListaHosts").Rows(i).Item("ip_txt").ToString).Status.ToString
                            End If
                        End If
                        EspaciosEn = "  "
                        For wc = 0 To 16 - Len(OMiDataSetIvti.Tables("ListaHosts").Rows(i).Item("ip_txt").ToString)
                            EspaciosEn += " "
                        Next
                        ContLinea1 = "  " & OMiDataSetIvti.Tables("ListaHosts").Rows(i).Item("ip_txt").ToString & EspaciosEn & OMiDataSetIvti.Tables("ListaHosts").Rows(i).Item("aliascompleto_txt").ToString
                        ' Gives 52 − length spaces, so the full name starts at column 52 when the
                        ' line so far is at most 50 characters long; a longer line gets a single
                        ' space.
                        ComplementoLinea1 = " "
                        For wc = 0 To 50 - Len(ContLinea1)
                            ComplementoLinea1 += " "
                        Next
                        ContLinea1 += ComplementoLinea1 & OMiDataSetIvti.Tables("ListaHosts").Rows(i).Item("NOMBRE_COMPLETO_txt").ToString

                        If PingIP Then
                            ' Gives 83 − length spaces, so the ping result starts at column 83
                            ' when the line is at most 80 characters long.
                            ContLinea2 = "  "
                            For wc = 0 To 80 - Len(ContLinea1)
                                ContLinea2 += " "
                            Next
                            ContLinea1 += ContLinea2 & Respuesta
                            ' Green means Success, dark yellow means a skipped ping (identified by
                            ' its first 18 characters), and red means any other status.
                            If Respuesta = "Success" Then
                                Console.ForegroundColor = System.ConsoleColor.Green
                            ElseIf Left(Respuesta, 18) = "No se realiza Ping" Then
                                Console.ForegroundColor = System.ConsoleColor.DarkYellow
                            Else
                                Console.ForegroundColor = System.ConsoleColor.Red
                            End If
                        End If

                        Console.WriteLine(ContLinea1)
                        Console.ResetColor()
                    Next
                End If
            Next

        Else
            Console.WriteLine("No se puede conectar con Ivti Sql Server")
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread: it reverse-resolves PosIPs.IP, stores the host name and returns the
    ''' same object as the result.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        Dim parametros As PosIPs = CType(e.Argument, PosIPs)
        parametros.ResultDNS = Dns.GetHostEntry(parametros.IP).HostName
        e.Result = parametros

    End Sub

    ''' <summary>
    ''' Reading e.Result rethrows when DoWork failed. On success, the slot at Posicion receives the
    ''' address, three spaces and the host name.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted

        Dim Resultado As PosIPs = e.Result
        ResultadosDNS(Resultado.Posicion) = Resultado.IP.ToString & "   " & Resultado.ResultDNS

    End Sub
    ''' <summary>
    ''' Resolves the text already in slot Contador and appends two spaces and the resolved host
    ''' name, so the slot must hold a name or address that GetHostEntry accepts.
    ''' </summary>
    Private Sub NuevaConsultaDNS()
        ResultadosDNS(Contador) += "  " & Dns.GetHostEntry(ResultadosDNS(Contador)).HostName
    End Sub


    Public Function IPNext(ByVal currentIP As IPAddress) As IPAddress

        'Function usada para obtener la IP siguiente a otra suministrada
        ' en argumento.

        Dim currentIPVal(3) As Integer
        Dim resultIP As String

        'Obtener las posiciones de cada octeto
        For i As Integer = 0 To 3
            currentIPVal(i) = currentIP.GetAddressBytes()(i)
        Next

        ' An octet below 255 is incremented and the loop stops; an octet at 255 becomes 0 and the
        ' carry moves one octet to the left.
        For j As Integer = 3 To 0 Step -1
            If currentIPVal(j) < 255 Then
                currentIPVal(j) += 1
                Exit For
            Else
                currentIPVal(j) = 0
            End If
        Next

        'Componer IP para resumarla

        resultIP = CStr(currentIPVal(0))
        For k As Integer = 1 To 3
            resultIP += "." & currentIPVal(k)
        Next
        Return IPAddress.Parse(resultIP)

    End Function

    ''' <summary>
    ''' Returns True when at least one authorisation row links CodUsuario to the given operation.
    ''' ExecuteScalar needs an open connection, so the call throws if opening failed.
    ''' </summary>
    Public Function CompAutOp(ByVal CodOperacion As Integer) As Boolean

        ConexionOrdenada_IVTI_rw()
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim Contador As Integer

        ' Str puts a leading space before non-negative numbers, which is why Trim wraps it;
        ' Trim(CodOperacion) converts the integer to text.
        SSql = "SELECT count(*) FROM T_AUTORIZACIONES WHERE Cod_Usuario_int =" & Trim(Str(CodUsuario)) & " AND Cod_Operacion_int=" & Trim(CodOperacion)
        cmd = New System.Data.SqlClient.SqlCommand(SSql, OConn_IVTI_rw)
        Contador = cmd.ExecuteScalar
        If Contador > 0 Then

            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' The result reports that the connection was open or that an open attempt ran.
    ''' P_Conexion_IVTI_rw catches its own exceptions, so callers such as Main check State
    ''' themselves.
    ''' </summary>
    Private Function ConexionOrdenada_IVTI_rw() As Boolean

        Dim Estado As Boolean = False

        If OConn_IVTI_rw Is Nothing Then
            P_Conexion_IVTI_rw()
            Estado = True
        Else
            If OConn_IVTI_rw.State = ConnectionState.Open Then
                Estado = True
            Else
                Try
                    P_Conexion_IVTI_rw()
                    Estado = True
                Catch ex As Exception
                End Try
            End If
        End If

        Return Estado
    End Function
    ''' <summary>
    ''' Creates the connection once, assigns the connection string from the application settings on
    ''' every call, and tries to open it; if Open fails, the connection is left closed.
    ''' </summary>
    Private Sub P_Conexion_IVTI_rw()

        If OConn_IVTI_rw Is Nothing Then
            OConn_IVTI_rw = New System.Data.SqlClient.SqlConnection
        End If

        OConn_IVTI_rw.ConnectionString = My.Settings.CadenaConexionEscritura

        Try
            OConn_IVTI_rw.Open()
        Catch ex As Exception

        End Try

    End Sub

    Public Function ConvertirABinario(ByVal DireccionIp) As String
        'Entra una IP en el formato que sea y sale en binario

        Dim UnaIP As IPAddress = IPAddress.Parse(DireccionIp)
        Dim longitud As Integer

        Dim IPBinaria_Octeto As String = ""

        ' Assigning to the function name sets the return value, which the loop builds up one octet
        ' at a time.
        ConvertirABinario = ""

        For I As Integer = 0 To 3

            IPBinaria_Octeto = Convert.ToString(UnaIP.GetAddressBytes()(I), 2)
            longitud = 8 - Len(IPBinaria_Octeto)
            For WLoopBinary = 1 To longitud
                IPBinaria_Octeto = "0" + IPBinaria_Octeto
            Next

            ConvertirABinario += IPBinaria_Octeto
        Next

    End Function
    ''' <summary>
    ''' Carries the slot index, the address and the DNS result from DoWork to RunWorkerCompleted.
    ''' </summary>
    Public Class PosIPs
        Public Posicion As Integer
        Public IP As IPAddress
        Public ResultDNS As String
    End Class
End Module
