Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Reflection
Imports System.Xml

Public Class ActualizarSistemas

    ''' <summary>
    ''' Default base address for downloads, replaced by leerUbicaciones from the "Direccion"
    ''' section; Procesar appends "&lt;nombre&gt;.rar" directly, so the value must end with a slash.
    ''' </summary>
    Dim direccionPagina As String = "http://updates.example/sistemas/"
    ''' <summary>
    ''' Filled from the "DireccionRED" section by leerUbicaciones.
    ''' </summary>
    Dim direccionRED As String
    ''' <summary>
    ''' Name of the executable relaunched when this form closes.
    ''' </summary>
    Dim NombreSistema As String = "Stock"
    ''' <summary>
    ''' Set by Verificar to the total number of checkboxes on the form, checked or not.
    ''' </summary>
    Dim aux As Integer
    ''' <summary>
    ''' Extraction command line built and run by Procesar.
    ''' </summary>
    Dim unRar As String

    ''' <summary>
    ''' Procesar declares locals with these same names, so these fields are not assigned there.
    ''' </summary>
    Private HttpWReq As HttpWebRequest
    Private web As WebClient

    ''' <summary>
    ''' Shared between the worker thread and RecorrerSistemas; it holds the outcome of the latest
    ''' Procesar call that set it, so one later success hides an earlier failure in the final check.
    ''' </summary>
    Public controlUp As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " FUNCIONES MIAS "
    ''' <summary>
    ''' Worker thread started in Load that runs RecorrerSistemas.
    ''' </summary>
    Dim mThreadFic As System.Threading.Thread
    ''' <summary>
    ''' Starts NombreSistema + ".exe" by file name alone, with no directory, when the updater
    ''' closes.
    ''' </summary>
    Private Sub ActualizarSistemas_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            Dim nomProceso As String = NombreSistema + ".exe"
            Dim p As Process
            p = New Process()
            p.EnableRaisingEvents = False
            p.StartInfo.FileName = nomProceso
            p.Start()
            p.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' leerUbicaciones must run before the thread starts, because it creates the checkboxes that
    ''' RecorrerSistemas walks.
    ''' </summary>
    Private Sub ActualizarSistemas_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Limpiar()
        leerUbicaciones()
        Me.SetTopLevel(True)
        ' Creamos un hilo para encolar el archivo de actualización
        mThreadFic = New System.Threading.Thread(AddressOf RecorrerSistemas)
        ' Iniciamos el hilo
        mThreadFic.Start()
    End Sub
    Private Sub Limpiar()
        ' Lets RecorrerSistemas read the checkboxes from the worker thread without marshalling
        ' through Invoke.
        Control.CheckForIllegalCrossThreadCalls = False
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Returns True when at least one checkbox is checked and stores the checkbox total in aux; for
    ''' example, three boxes with one checked give aux = 3 and True.
    ''' </summary>
    Private Function Verificar() As Boolean
        Dim ctrl As Control
        Dim cont As Integer = 0
        aux = 0


        For Each ctrl In Me.Controls
            ' Exact type comparison, so controls derived from CheckBox are not counted.
            If (ctrl.GetType.Equals(GetType(CheckBox))) Then
                aux = aux + 1
                Try

                    Dim chk As CheckBox = CType(ctrl, CheckBox)
                    If (chk.Checked) Then
                        cont = cont + 1
                    End If

                Catch ex As Exception

                End Try
            End If
        Next

        If (cont = 0) Then

            Return False


        Else
            Return True

        End If

    End Function

    ''' <summary>
    ''' Runs on the worker thread and handles the checked systems one after another, in the order of
    ''' Me.Controls; an exception for one system shows a message and the loop continues with the
    ''' next.
    ''' </summary>
    Private Sub RecorrerSistemas()

        Dim ctrl As Control
        For Each ctrl In Me.Controls
            If (ctrl.GetType.Equals(GetType(CheckBox))) Then

                Try

                    Dim chk As CheckBox = CType(ctrl, CheckBox)
                    If (chk.Checked) Then

                        ' The Tag holds the DetalleSistema attached in leerUbicaciones.
                        Dim ds As DetalleSistema = CType(chk.Tag, DetalleSistema)

                        Procesar(ds)

                    End If

                Catch ex As Exception
                    MsgBox("Proceso no finalizado", MsgBoxStyle.Critical, "Update")
                End Try

            End If
        Next

        'Proceso Finalizado - Verificación
        If (controlUp = False) Then

            MsgBox("La descarga no pudo ser completada...", MsgBoxStyle.Exclamation, "Update Error")
        End If

    End Sub
    ''' <summary>
    ''' First probes the base address, then requests the archive, downloads it into the system's
    ''' folder and extracts it with an UnRar executable expected in that same folder. For example,
    ''' NombreSistema "Stock" and Ubicacion "C:\Sis" download base &amp; "Stock.rar" to
    ''' "C:\Sis\Stock.rar".
    ''' </summary>
    Private Sub Procesar(d As DetalleSistema)

        Dim Req As System.Net.HttpWebRequest
        Dim web As System.Net.WebClient
        Dim ubicacionTotal As String = ""
        Dim direccionCompletaSistema As String = ""
        Dim nombreArchivo As String = d.NombreSistema + ".rar"
        Dim ubicacion As String = d.Ubicacion

        Try
            '____________SE VERIFICA EL ESTADO DEL SERVIDOR DE INTERNET______________'
            'SE HACE UN INTENT PARA CONECTARSE AL SERVIDOR DE INTERNET
            Try
                ' GetResponse throws WebException when there is no connection or on an error
                ' status, which sends control to the catch below.
                Req = System.Net.HttpWebRequest.Create(direccionPagina)
                Req.KeepAlive = False
                Req.GetResponse()

                If (Req.HaveResponse = False) Then
                    MsgBox("No se pudo realizar la conexión con el Servidor de Internet." & vbNewLine & "Se intentará a travez del servidor de actualizaciones local...Aguarde un momento.", MsgBoxStyle.Information, "Update")
                    ubicacionTotal = ubicacion & "\" & nombreArchivo
                    Exit Sub
                End If

            Catch ex As System.Net.WebException
                ' Exit Sub leaves only this system; RecorrerSistemas still goes on to the next
                ' checked one.
                MsgBox("No se pudo realizar la conexión con el Servidor de Internet." & vbNewLine & "Se intentará a travez del servidor de actualizaciones local...Aguarde un momento.", MsgBoxStyle.Information, "Update")
                ubicacionTotal = ubicacion & "\" & nombreArchivo
                controlUp = False
                Exit Sub
            Finally
                ' Runs on every exit path, including Exit Sub, and releases the probe before the
                ' archive request.
                Req.Abort()
            End Try
            'SE HACE UN INTENT PARA CONECTARSE AL RUTA DONDE ESTA ALOJADO EL DOWNLOAD
            Try

                direccionCompletaSistema = direccionPagina & nombreArchivo
                ubicacionTotal = ubicacion & "\" & nombreArchivo

                ' A missing archive, such as a 404, raises WebException and reaches the catch
                ' below, which leaves controlUp unchanged.
                Req = System.Net.HttpWebRequest.Create(direccionCompletaSistema)
                Req.KeepAlive = True
                Req.GetResponse()

                If (Req.HaveResponse = True) Then
                    web = New System.Net.WebClient
                    ' DownloadFile writes to the target path, replacing any file already there.
                    web.DownloadFile(direccionCompletaSistema, ubicacionTotal)
                    Try
                        ' "e" with -ep extracts without stored paths, -o+ overwrites existing
                        ' files, and -x*.jpg skips JPEG entries; the paths are quoted so folders
                        ' with spaces work. With "C:\Sis" this gives "C:\Sis\UnRar" e -ep -o+
                        ' "C:\Sis\Stock.rar" "C:\Sis" -x*.jpg.
                        unRar = """" & ubicacion & "\" & "UnRar"" e -ep -o+ """ & ubicacionTotal & """ """ & ubicacion & """  -x*.jpg"
                        ' Runs hidden and waits for the extraction to finish, so the success
                        ' message follows it; Shell raises an exception if UnRar cannot be
                        ' started, which the catch reports.
                        Shell(unRar, AppWinStyle.Hide, True)
                        MsgBox("Descarga completada...", MsgBoxStyle.Information, "Update web")
                        controlUp = True
                    Catch ex As Exception
                        controlUp = False
                        MsgBox("No se pudo descomprimir el archivo", MsgBoxStyle.Information, "Sistema")
                    End Try


                Else
                    MsgBox("No existen actualizaciones disponibles en el Servidor de Internet", MsgBoxStyle.Information, "Update")
                    Exit Sub
                End If

            Catch ex As System.Net.WebException
                MsgBox("No se pudo realizar la conexión con el Servidor de Internet." & vbNewLine & "Se intentará a travez del servidor de actualizaciones local...Aguarde un momento.", MsgBoxStyle.Information, "Update")
                direccionCompletaSistema = direccionRED & nombreArchivo
                ubicacionTotal = ubicacion & "\" & nombreArchivo
                Exit Sub
            Finally
                Req.Abort()
            End Try


        Catch ex As Exception
            ' Any other exception is shown in full, with its stack trace.
            MsgBox(ex.ToString)
        Finally

            ' The form is re-enabled through BeginInvoke so the change runs on the UI thread; the
            ' handle check avoids BeginInvoke failing after the form's handle is gone.
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                     Me.Enabled = True
                                                     Me.Cursor = Cursors.Default
                                                 End Sub))
            End If
        End Try

    End Sub
    Private Sub ContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenu1.Popup
        Dim cm As ContextMenu = CType(sender, ContextMenu)
        Dim chk As CheckBox = CType(cm.SourceControl, CheckBox)
        Dim padre As DetalleSistema = CType(chk.Tag, DetalleSistema)
    End Sub
    ''' <summary>
    ''' All checkboxes share ContextMenu1, so SourceControl identifies the checkbox the menu was
    ''' opened on.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem2.Click

        Dim tempMenuItem As MenuItem = CType(sender, MenuItem)
        Dim cm As ContextMenu = tempMenuItem.GetContextMenu
        Dim chk As CheckBox = CType(cm.SourceControl, CheckBox)

        Dim d As DetalleSistema = CType(chk.Tag, DetalleSistema)

        actualizarUbicacion(d)

    End Sub
    ''' <summary>
    ''' Updates the DetalleSistema that the checkbox Tag refers to, so later processing uses the new
    ''' folder, and then writes the folder to the XML file; cancelling the dialog changes nothing.
    ''' </summary>
    Private Sub actualizarUbicacion(d As DetalleSistema)
        Me.FolderBrowser.Description = ""
        Me.FolderBrowser.RootFolder = System.Environment.SpecialFolder.Desktop
        Me.FolderBrowser.ShowNewFolderButton = True

        If Me.FolderBrowser.ShowDialog() = DialogResult.OK Then

            'se actualiza la fila seleccionada
            d.Ubicacion = FolderBrowser.SelectedPath
            grabarUbicacion(d.Ubicacion, d.CodigoSistema)
        End If


    End Sub
    ''' <summary>
    ''' Reads Elrivo2.xml from the assembly's folder and adds one checkbox for each "add" entry
    ''' under configuration/Sistemas; a missing section or attribute raises NullReferenceException,
    ''' which Load does not catch.
    ''' </summary>
    Private Sub leerUbicaciones()

        Dim curAssembly As Assembly
        Dim exePath As String
        Dim dirPath As String

        curAssembly = Assembly.GetExecutingAssembly()
        exePath = curAssembly.Location
        dirPath = System.IO.Path.GetDirectoryName(exePath)

        Dim objInfoArchivo As New FileInfo(dirPath & "\Elrivo2.xml")
        Dim doc As New XmlDocument()
        doc.Load(objInfoArchivo.FullName)

        Dim nodo As XmlNode

        'lOS SISTEMAS
        For Each nodo In doc.Item("configuration").Item("Sistemas")
            ' Skips non-"add" children such as comments.
            If nodo.Name = "add" Then
                Dim cod As String = nodo.Attributes.GetNamedItem("codigo").Value
                Dim ds As New DetalleSistema
                ds.CodigoSistema = cod
                ds.NombreSistema = nodo.Attributes.GetNamedItem("nombre").Value
                ds.Ubicacion = nodo.Attributes.GetNamedItem("ubicacion").Value
                Dim chk As New CheckBox
                chk.Text = ds.NombreSistema
                chk.Tag = ds
                chk.ContextMenu = Me.ContextMenu1
                ' Every system starts checked, and the worker thread starts right after this in
                ' Load, so all listed systems are processed unless the user changes a box first.
                chk.Checked = True
                ' Stacks the boxes: each is placed at the current client height minus the picture
                ' height, and the form then grows by one box height. With height 200 and a picture
                ' of 50, the first box lands at y=150 and the second at 150 plus one box height.
                chk.Location = New System.Drawing.Point(2, Me.ClientSize.Height - Me.PictureBox1.Height)
                Me.ClientSize = New System.Drawing.Size(Me.ClientSize.Width, Me.ClientSize.Height + chk.Height)
                Me.Controls.Add(chk)
            End If
        Next
        'LA DIRECCION WEB
        For Each nodo In doc.Item("configuration").Item("Direccion")
            If nodo.Name = "add" Then
                ' If several "add" entries exist, the last one wins.
                direccionPagina = nodo.Attributes.GetNamedItem("direccion").Value
            End If
        Next
        'LA DIRECCION DEL SERVIDOR LOCAL
        For Each nodo In doc.Item("configuration").Item("DireccionRED")
            If nodo.Name = "add" Then
                direccionRED = nodo.Attributes.GetNamedItem("direccionRED").Value
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reloads the file and updates only the first entry whose codigo matches exactly, case
    ''' included; if none matches, the file is saved unchanged.
    ''' </summary>
    Private Sub grabarUbicacion(ubicacion As String, codigoSistema As String)

        Dim curAssembly As Assembly
        Dim exePath As String
        Dim dirPath As String

        curAssembly = Assembly.GetExecutingAssembly()
        exePath = curAssembly.Location
        dirPath = System.IO.Path.GetDirectoryName(exePath)

        Dim objInfoArchivo As New FileInfo(dirPath & "\Elrivo2.xml")
        Dim doc As New XmlDocument()
        doc.Load(objInfoArchivo.FullName)

        Dim nodo As XmlNode

        'lOS SISTEMAS
        For Each nodo In doc.Item("configuration").Item("Sistemas")
            If nodo.Name = "add" Then
                If (nodo.Attributes.GetNamedItem("codigo").Value.Equals(codigoSistema)) Then
                    nodo.Attributes.GetNamedItem("ubicacion").Value = ubicacion
                    Exit For
                End If
            End If
        Next
        'Se guarda los cambios en el archivo de configuración
        doc.Save(objInfoArchivo.FullName)
    End Sub


#End Region
End Class

''' <summary>
''' Holds one system's code, display name and local folder, as read from the configuration file.
''' </summary>
Public Class DetalleSistema

    Dim vCodigo As String
    Dim vNombre As String
    Dim vUbicacion As String

#Region " ATRIBUTOS "

    ''' <summary>
    ''' Created on first construction; every instance is added to it and stays referenced for as
    ''' long as the shared list exists.
    ''' </summary>
    Dim Shared dm As ArrayList

    Public Sub New()
        If dm Is Nothing Then
            dm = New ArrayList
        End If
        dm.Add(Me)
    End Sub

    Public Property CodigoSistema() As String
        Get
            Return vCodigo
        End Get
        Set(ByVal Value As String)
            Me.vCodigo = Value
        End Set
    End Property

    Public Property NombreSistema() As String
        Get
            Return vNombre
        End Get
        Set(ByVal Value As String)
            Me.vNombre = Value
        End Set
    End Property

    Public Property Ubicacion() As String
        Get
            Return vUbicacion
        End Get
        Set(ByVal Value As String)
            Me.vUbicacion = Value
        End Set
    End Property

#End Region

End Class
