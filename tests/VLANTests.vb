' Runs VLAN.exe under mono, as a user does, against the SQL Server stand-in loaded with the
' schema (src/IVTI.sql) and the sample catalogue (tests/IVTI-muestra.sql).

''' <summary>Starts the stand-in before the tests and stops it after them.</summary>
Public Class ServidorIvti
    Implements IDisposable

    Public Shared ReadOnly Raiz As String = BuscarRaiz()
    Private ReadOnly Servidor As Process

    Public Sub New()
        Dim inicio As New ProcessStartInfo("dotnet") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        For Each argumento In {Path.Combine(Raiz, "stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll"),
                               Path.Combine(Raiz, "src/IVTI.sql"), Path.Combine(Raiz, "tests/IVTI-muestra.sql")}
            inicio.ArgumentList.Add(argumento)
        Next
        Servidor = Process.Start(inicio)
        ' It prints its first line once it listens, and nothing when it can't.
        Assert.NotNull(Servidor.StandardOutput.ReadLine())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Servidor.Kill()
        Servidor.WaitForExit()
    End Sub

    Private Shared Function BuscarRaiz() As String
        Dim carpeta = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(carpeta, "src/VLAN.vbproj"))
            carpeta = Path.GetDirectoryName(carpeta.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return carpeta
    End Function

    ''' <summary>Runs VLAN.exe with the arguments given and returns what it printed.</summary>
    Public Shared Function Vlan(ParamArray argumentos As String()) As String
        Return Ejecutar({"mono"}, argumentos)
    End Function

    ''' <summary>
    ''' Runs VLAN.exe as Vlan does, in a mount namespace of its own where /etc/hosts names
    ''' srvdoblepila with ::1 first and 127.0.0.20 after it, as a dual-stack host's DNS answer does.
    ''' </summary>
    Public Shared Function VlanDoblePila(ParamArray argumentos As String()) As String
        Dim hosts = Path.GetTempFileName()
        File.WriteAllText(hosts, "127.0.0.1 localhost" & vbLf & "::1 srvdoblepila" & vbLf & "127.0.0.20 srvdoblepila" & vbLf)
        Try
            Return Ejecutar({"unshare", "-m", "sh", "-c", "mount --bind ""$0"" /etc/hosts && exec ""$@""", hosts, "mono"}, argumentos)
        Finally
            File.Delete(hosts)
        End Try
    End Function

    Private Shared Function Ejecutar(orden As String(), argumentos As String()) As String
        Dim inicio As New ProcessStartInfo(orden(0)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        inicio.Environment("LANG") = "C.UTF-8"
        For Each argumento In orden.Skip(1)
            inicio.ArgumentList.Add(argumento)
        Next
        inicio.ArgumentList.Add(Path.Combine(Raiz, "src/bin/Debug/net48/VLAN.exe"))
        For Each argumento In argumentos
            inicio.ArgumentList.Add(argumento)
        Next
        Using proceso = Process.Start(inicio)
            Dim salida = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return salida
        End Using
    End Function
End Class

Public Class VLANTests
    Implements IClassFixture(Of ServidorIvti)

    Private Shared Function Vlan(ParamArray argumentos As String()) As String
        Return ServidorIvti.Vlan(argumentos)
    End Function

    <Fact>
    Public Sub SinArgumentosMuestraElUso()
        Dim salida = Vlan()
        Assert.Contains("Indique VLAN, Red, IP o Nombre de un Servidor registrado.", salida)
        Assert.Contains("   vlan (vlan,red,ip,nombre_host) [-l] [-p]", salida)
        Assert.Contains("   vlan -f nombrefichero", salida)
        Assert.Contains("   -l                    Lista las IPs", salida)
        Assert.Contains("   -p                    Hace Ping", salida)
        Assert.Contains("   -f ""nombrefichero""    Lista VLANs", salida)
    End Sub

    <Fact>
    Public Sub UnNumeroDeVlanMuestraCadaUbicacionConSusFirewalls()
        Dim salida = Vlan("110")
        Dim tres = salida.IndexOf("Cod. Ubicación:     E-3600")
        Dim jc = salida.IndexOf("Cod. Ubicación:     E-2978")
        Assert.True(tres > 0 AndAlso jc > tres, salida)
        Assert.Contains("Nombre Ubicación:   Centro de Proceso de Datos JC", salida)
        Assert.Contains("RED:                127.0.2.0", salida)
        Assert.Contains("Máscara CIDR:       25", salida)
        Assert.Contains("Default Gateway:    127.0.1.1", salida)
        ' Two firewalls in the first VLAN, one in the second; none carried from one to the other.
        Dim primera = salida.Substring(0, jc)
        Dim segunda = salida.Substring(jc)
        Assert.Contains("Nº de Firewalls:    2", primera)
        Assert.Contains("Firewall:           FW-3C-EXTERNO", primera)
        Assert.Contains("Firewall:           FW-3C-INTERNO", primera)
        Assert.Contains("Firewall:           FW-JC-INTERNO", segunda)
        Assert.DoesNotContain("FW-3C", segunda)
        Assert.DoesNotContain("Nº de Firewalls", segunda)
    End Sub

    <Fact>
    Public Sub Opciones3CyJCEligenLaUbicacion()
        Dim salida = Vlan("110", "-3C")
        Assert.Contains("E-3600", salida)
        Assert.DoesNotContain("E-2978", salida)
        salida = Vlan("110", "-JC")
        Assert.Contains("E-2978", salida)
        Assert.DoesNotContain("E-3600", salida)
    End Sub

    <Fact>
    Public Sub UnaIPoUnaRedDanLaVlanQueLaContiene()
        Assert.Contains("Descripción:        Servidores de aplicaciones 3C", Vlan("127.0.1.254"))
        Assert.Contains("Descripción:        Servidores de aplicaciones JC", Vlan("127.0.2.0/25"))
        ' The broadcast address lies past the last host, in no VLAN.
        Assert.DoesNotContain("VLAN:", Vlan("127.0.2.127"))
    End Sub

    <Fact>
    Public Sub EntradasNoValidas()
        Assert.Contains("Dirección IP no válida", Vlan("127.0.2.300"))
        Assert.Contains("Código de VLAN no válido", Vlan("1x0"))
    End Sub

    <Fact>
    Public Sub UnNombreDeHostSeResuelveYMuestraSuVlan()
        Dim salida = Vlan("localhost")
        Assert.Contains("localhost:          127.0.0.1", salida)
        Assert.Contains("VLAN:               120", salida)
        ' The IPv4 address is the one looked up, though DNS lists ::1 first.
        salida = ServidorIvti.VlanDoblePila("srvdoblepila")
        Assert.Contains("srvdoblepila:       127.0.0.20", salida)
        Assert.Contains("VLAN:               120", salida)
        ' A label of 64 characters is refused by the resolver itself, so no query leaves the machine.
        Assert.Contains("Nombre de Host no encontrado.", Vlan(New String("n"c, 64) & ".invalid"))
    End Sub

    <Fact>
    Public Sub OpcionLListaLosServidoresEnOrdenDeDireccion()
        Dim salida = Vlan("120", "-l")
        Dim lineas = salida.Split(ControlChars.Lf).Where(Function(l) l.StartsWith("  127.")).ToArray()
        Assert.Equal({"127.0.0.1", "127.0.0.12", "127.0.0.13", "127.0.0.20", "127.0.0.100"},
                     lineas.Select(Function(l) l.Split(" "c, StringSplitOptions.RemoveEmptyEntries)(0)).ToArray())
        Assert.Contains("srvapp01                       Servidor de aplicaciones 01", lineas(0))
        Assert.DoesNotContain("Success", salida)
        ' A server with no alias is listed too.
        Assert.Contains("  127.0.1.30                                        Servidor de base de datos 01", Vlan("110", "-l"))
    End Sub

    <Fact>
    Public Sub OpcionPHacePingSalvoANfsYVMotion()
        Dim lineas = Vlan("120", "-p").Split(ControlChars.Lf)
        Assert.EndsWith("Success", lineas.Single(Function(l) l.Contains(" srvapp01 ")).TrimEnd())
        Assert.EndsWith("No se realiza Ping (NFS)", lineas.Single(Function(l) l.Contains(" NFSsrvnas01 ")).TrimEnd())
        Assert.EndsWith("No se realiza Ping (NFS)", lineas.Single(Function(l) l.Contains(" NICMsrvesx01 ")).TrimEnd())
        Assert.EndsWith("No se realiza Ping (VMware vMotion)", lineas.Single(Function(l) l.Contains(" NICMVHsrvesx01 ")).TrimEnd())
    End Sub

    <Fact>
    Public Sub OpcionFContestaCadaLineaDelFichero()
        Dim fichero = Path.GetTempFileName()
        File.WriteAllLines(fichero, {"127.0.1.255", "127.0.1.50", "127.0.2.999", "", "localhost", "srvdoblepila"})
        Dim salida = ServidorIvti.VlanDoblePila("-f", fichero)
        File.Delete(fichero)
        ' The first line is in no VLAN, and the lines after it still find theirs.
        Dim partes = {"IP:                 127.0.1.255", "No pertenece al Catálogo de VLANs",
                      "IP:                 127.0.1.50", "VLAN:               110",
                      "Dirección IP no válida: 127.0.2.999",
                      "Nombre:             localhost", "IP:                 127.0.0.1", "VLAN:               120",
                      "Nombre:             srvdoblepila", "IP:                 127.0.0.20", "VLAN:               120"}
        Dim desde = 0
        For Each parte In partes
            desde = salida.IndexOf(parte, desde)
            Assert.True(desde >= 0, parte & " no está en su orden en:" & vbLf & salida)
        Next
        Assert.Contains("El fichero /no/existe.txt no existe", Vlan("-f", "/no/existe.txt"))
    End Sub
End Class
