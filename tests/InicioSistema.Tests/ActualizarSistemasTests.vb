Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports Xunit

' Pruebas de los trabajos del formulario, a través de su propio código (sus miembros privados por reflexión).
' Los MsgBox son modales: lo que muestra uno corre en un hilo de fondo y la prueba espera sus archivos,
' atendiendo mientras tanto los mensajes de las ventanas creadas en su hilo.
Public Class ActualizarSistemasTests

    ''' <summary>
    ''' The folder of the assembly under test; Elrivo2.xml is written here and read back from here,
    ''' so the tests expect the form to find its configuration next to its own executable.
    ''' </summary>
    Private ReadOnly carpetaExe As String = Path.GetDirectoryName(GetType(ActualizarSistemas).Assembly.Location)
    ''' <summary>
    ''' Climbs five levels up from the test output folder to a shared stubs folder, which holds the
    ''' web server content, the UnRar helper and the Stock.exe stub.
    ''' </summary>
    Private ReadOnly stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))

    ''' <summary>
    ''' Overwrites Elrivo2.xml with exactly two systems, codes 1 and 2, in that order, plus the
    ''' given download address and a fixed network path, so each test starts from a known
    ''' configuration.
    ''' </summary>
    Private Sub EscribirElrivo(direccion As String, ubicacion1 As String, ubicacion2 As String)
        File.WriteAllText(Path.Combine(carpetaExe, "Elrivo2.xml"),
            "<configuration><Sistemas>" &
            "<add codigo=""1"" nombre=""Compras"" ubicacion=""" & ubicacion1 & """/>" &
            "<add codigo=""2"" nombre=""Stock"" ubicacion=""" & ubicacion2 & """/>" &
            "</Sistemas><Direccion><add direccion=""" & direccion & """/></Direccion>" &
            "<DireccionRED><add direccionRED=""\\servidor\sistemas\""/></DireccionRED></configuration>")
    End Sub

    ''' <summary>
    ''' Finds a private instance method by name and runs it on the form; any exception thrown inside
    ''' reaches the test wrapped in a TargetInvocationException.
    ''' </summary>
    Private Shared Function Llamar(f As ActualizarSistemas, metodo As String, ParamArray args() As Object) As Object
        Return GetType(ActualizarSistemas).GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
    End Function

    Private Shared Function Campo(nombre As String) As FieldInfo
        Return GetType(ActualizarSistemas).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance)
    End Function

    ''' <summary>
    ''' The background thread blocks on any modal MsgBox instead of the test thread. IsBackground
    ''' stops a box left open from keeping the test process alive.
    ''' </summary>
    Private Shared Sub EnFondo(accion As ThreadStart)
        Dim hilo As New Thread(accion)
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    ''' <summary>
    ''' Polls every 100 ms for up to 30 seconds, pumping messages so windows owned by the test
    ''' thread keep responding. It returns a last evaluation, so a condition met right at the
    ''' deadline still counts.
    ''' </summary>
    Private Shared Function Esperar(condicion As Func(Of Boolean)) As Boolean
        Dim limite As Date = Now.AddSeconds(30)
        While Not condicion() AndAlso Now < limite
            Application.DoEvents()
            Thread.Sleep(100)
        End While
        Return condicion()
    End Function

    Private Shared Function CarpetaTemporal() As String
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    <Fact>
    Public Sub LeerUbicacionesMuestraCadaSistemaMarcado()
        EscribirElrivo("http://127.0.0.1:9/sistemas/", "/tmp/compras", "/tmp/stock")
        Using f As New ActualizarSistemas
            Llamar(f, "leerUbicaciones")
            Dim chks As List(Of CheckBox) = f.Controls.OfType(Of CheckBox)().ToList()
            Assert.Equal(2, chks.Count)
            ' Each checkbox carries its system in Tag; joining code, name and location checks the
            ' values and that the order follows the XML.
            Dim detalles = chks.Select(Function(c) CType(c.Tag, DetalleSistema)).Select(Function(d) d.CodigoSistema & "|" & d.NombreSistema & "|" & d.Ubicacion)
            Assert.Equal({"1|Compras|/tmp/compras", "2|Stock|/tmp/stock"}, detalles)
            For Each chk As CheckBox In chks
                Assert.True(chk.Checked)
                ' Every checkbox must fit vertically between Label1 and PictureBox1.
                Assert.True(chk.Top >= f.Controls("Label1").Bottom AndAlso chk.Bottom <= f.Controls("PictureBox1").Top)
            Next
            Assert.Equal("http://127.0.0.1:9/sistemas/", Campo("direccionPagina").GetValue(f))
        End Using
    End Sub

    <Fact>
    Public Sub RecorrerSistemasDescargaYExtraeSoloLosMarcados()
        ' Binding to port 0 lets the system choose a free port, and stopping the listener releases
        ' it for the Python server.
        Dim oyente As New TcpListener(IPAddress.Loopback, 0)
        oyente.Start()
        Dim puerto As Integer = CType(oyente.LocalEndpoint, IPEndPoint).Port
        oyente.Stop()
        Dim servidor As Process = Process.Start("python3", "-m http.server " & puerto & " --bind 127.0.0.1 --directory """ & Path.Combine(stubs, "servidor") & """")
        Try
            Dim compras As String = CarpetaTemporal(), stock As String = CarpetaTemporal()
            ' Only the Stock folder gets the UnRar helper, because only Stock is expected to be
            ' downloaded and extracted.
            File.Copy(Path.Combine(stubs, "UnRar"), Path.Combine(stock, "UnRar"))
            EscribirElrivo("http://127.0.0.1:" & puerto & "/sistemas/", compras, stock)
            Dim f As New ActualizarSistemas
            Llamar(f, "leerUbicaciones")
            ' Unchecks Compras, the first system, so its empty folder later proves that unmarked
            ' systems are skipped.
            f.Controls.OfType(Of CheckBox)().First().Checked = False
            Dim cursorFueraDeSuHilo As New List(Of Boolean)
            ' Records, for each cursor change, whether it happened off the form's thread.
            AddHandler f.CursorChanged, Sub() cursorFueraDeSuHilo.Add(f.InvokeRequired)
            ' Reading Handle creates the window on the test thread, so InvokeRequired is
            ' meaningful and Esperar pumps its messages.
            Dim ventana As IntPtr = f.Handle
            ' A SocketException only means the server is not listening yet, so waiting continues.
            Assert.True(Esperar(Function()
                                    Try
                                        Return New TcpClient("127.0.0.1", puerto).Connected
                                    Catch ex As SocketException
                                        Return False
                                    End Try
                                End Function))
            EnFondo(Sub() Llamar(f, "RecorrerSistemas"))
            ' Stock.txt appears only after extraction. The .rar is expected to remain and no .jpg
            ' to be left behind.
            Assert.True(Esperar(Function() File.Exists(Path.Combine(stock, "Stock.txt"))))
            Assert.True(File.Exists(Path.Combine(stock, "Stock.rar")))
            Assert.False(File.Exists(Path.Combine(stock, "Stock.jpg")))
            Assert.Empty(Directory.GetFiles(compras))
            ' Tras "Descarga completada..." la actualización toca la ventana solo desde el hilo de esta
            Dim caja As Form = Nothing
            Assert.True(Esperar(Function()
                                    caja = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Text = "Update web")
                                    Return caja IsNot Nothing
                                End Function))
            ' The box belongs to the background thread, so Close is sent to that thread through
            ' Invoke.
            caja.Invoke(New MethodInvoker(AddressOf caja.Close))
            Assert.True(Esperar(Function() cursorFueraDeSuHilo.Count > 0))
            ' Exactly one cursor change is expected, and it must come from the form's own thread.
            Assert.Equal({False}, cursorFueraDeSuHilo)
        Finally
            servidor.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub AlCerrarIniciaStock()
        Dim carpeta As String = CarpetaTemporal(), anterior As String = Environment.CurrentDirectory
        File.Copy(Path.Combine(stubs, "Stock.exe"), Path.Combine(carpeta, "Stock.exe"))
        ' The closing handler is expected to find Stock.exe in the current directory. The previous
        ' directory is restored in Finally so later tests are unaffected.
        Environment.CurrentDirectory = carpeta
        Try
            Dim f As New ActualizarSistemas
            EnFondo(Sub() Llamar(f, "ActualizarSistemas_FormClosed", f, New FormClosedEventArgs(CloseReason.UserClosing)))
            ' The Stock.exe stub writes Stock.log, which is the only evidence here that it was
            ' started.
            Assert.True(Esperar(Function() File.Exists(Path.Combine(carpeta, "Stock.log"))))
        Finally
            Environment.CurrentDirectory = anterior
        End Try
    End Sub

    <Fact>
    Public Sub GrabarUbicacionCambiaSoloElSistemaDeEseCodigo()
        EscribirElrivo("http://127.0.0.1:9/sistemas/", "/tmp/compras", "/tmp/stock")
        Using f As New ActualizarSistemas
            ' Rewrites the location of code "2" only; the file is read again after the form has
            ' been disposed.
            Llamar(f, "grabarUbicacion", "/tmp/nueva", "2")
        End Using
        Dim doc As New XmlDocument()
        doc.Load(Path.Combine(carpetaExe, "Elrivo2.xml"))
        Dim sistemas As XmlNodeList = doc.SelectNodes("/configuration/Sistemas/add")
        ' Code 1 must keep its original location while code 2 takes the new one.
        Assert.Equal("/tmp/compras", sistemas(0).Attributes("ubicacion").Value)
        Assert.Equal("/tmp/nueva", sistemas(1).Attributes("ubicacion").Value)
    End Sub

End Class
