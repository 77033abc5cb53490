Imports System
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.ComponentModel
Imports System.Timers
Imports System.Xml
Imports System.IO
Imports System.Windows.Documents
Imports System.Security.AccessControl
Imports Xceed.Zip
Imports Xceed.Ftp
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports Variables

Partial Public Class MainWindow

#Region "utiles"

    ''' <summary>
    ''' Connection settings object that receives the server, database and password typed into the
    ''' three edit boxes; the TextChanged and PasswordChanged handlers write to it, and it is
    ''' separate from con.
    ''' </summary>
    Dim cadenaconexion As New CadenaConexionPostgres
    ''' <summary>
    ''' mihal and mihalemp are sent as the emp and loc query values by sincronizador.
    ''' </summary>
    Dim mihal As String = ""
    Dim mihalemp As String = ""
    Dim numemp As String = ""
    ''' <summary>
    ''' minutox is counted up by Timer2_Tick and wraps back to 0 on reaching 40; both counters are
    ''' reset to 0 on load and when the upload worker completes.
    ''' </summary>
    Dim minuto As Integer = 0
    Dim minutox As Integer = 0
    ''' <summary>
    ''' Company or base identifier taken from the base node of sincronizargen.xml; every API request
    ''' sends it as idempresa.
    ''' </summary>
    Dim NombreBase As String = ""
    Dim link1 As String = ""

    ''' <summary>
    ''' Holds the Postgres host, database and password read from the XML configuration files;
    ''' sincronizacompras declares a local variable with the same name that hides this field.
    ''' </summary>
    Dim con As New CadenaConexionPostgres

    ''' <summary>
    ''' Periodic sync timer with a 30 minute interval. Each tick stops it, and the completion
    ''' handler of whichever worker finishes restarts it, so a new interval only begins once a sync
    ''' run has ended.
    ''' </summary>
    Dim Timer2 As New DispatcherTimer
    ''' <summary>
    ''' One-shot timer with a 100 ms interval; its tick hides the window and stops the timer, so the
    ''' window drops to the tray shortly after start-up.
    ''' </summary>
    Dim Timer3 As New DispatcherTimer
    ''' <summary>
    ''' Number of locals handled so far in the current download run; above 1, sincronizatablaabajo
    ''' skips the clientes and formulaciones download for that local.
    ''' </summary>
    Dim soloprimerlocal As Integer = 0
    ''' <summary>
    ''' Column 1 of the first local returned by the API; used as the table suffix when looking up
    ''' formulaciones while building consumo rows.
    ''' </summary>
    Dim primerlocal As String = ""

    ''' <summary>
    ''' Last window state that was not minimized, kept so btnAbrir can bring the window back the way
    ''' it was.
    ''' </summary>
    Private m_storedWindowState As WindowState = WindowState.Normal
    ''' <summary>
    ''' Document shown in the upload log box; agregarlinea replaces it with a new one once more than
    ''' 500 lines have been written.
    ''' </summary>
    Private myFlowDoc As New FlowDocument

    ''' <summary>
    ''' Document shown in the download log box, used for both the download and purchase runs and
    ''' replaced in the same way by agregarlineaBajada.
    ''' </summary>
    Private myFlowDocBajar As New FlowDocument
    ''' <summary>
    ''' Count of paragraphs in the current upload log document; it is also printed as the prefix of
    ''' each line.
    ''' </summary>
    Dim lineas As Integer = 0

    Dim lineasBajada As Integer = 0

    ''' <summary>
    ''' Three workers: upload, download of sales tables, and download of purchases. Their progress
    ''' and completion handlers run on the UI thread and are the only places the workers touch the
    ''' logs and indicators.
    ''' </summary>
    Private WithEvents BgSubir As New BackgroundWorker
    Private WithEvents BgBajar As New BackgroundWorker
    Private WithEvents BgCompras As New BackgroundWorker

    ''' <summary>
    ''' Values are used both as the ReportProgress percentage and as the Estado argument of the log
    ''' methods. The log methods pick colours by exact match, so g_critico (35) is not treated as
    ''' lying between c_Problema and d_Correcto.
    ''' </summary>
    Public Enum EstadoSubida As Integer
        a_Incio = 0
        b_IniciaProceso = 20
        c_Problema = 30
        d_Correcto = 50
        e_TerminaProceso = 60
        f_Fin = 100
        g_critico = 35
    End Enum

    ''' <summary>
    ''' Selects which indicator label Semaforo switches on or off.
    ''' </summary>
    Public Enum Semaforos As Integer
        Subida = 0
        Bajada = 1
        Api = 2
        Ping = 3
        Compras = 4
    End Enum

    ''' <summary>
    ''' Restores the window from the tray: Show first, then apply the remembered state, because a
    ''' hidden window keeps the minimized state it had when it was hidden.
    ''' </summary>
    Private Sub btnAbrir_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAbrir.Click
        Me.Show()
        Me.WindowState = Me.m_storedWindowState
        bordeAbrir.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Minimizing hides the window, which in turn shows the tray icon through OnIsVisibleChanged;
    ''' any other state is remembered for btnAbrir.
    ''' </summary>
    Public Sub OnStateChanged(ByVal sender As Object,
                                 ByVal args As EventArgs)
        If Me.WindowState = WindowState.Minimized Then
            Me.Hide()
        Else
            Me.m_storedWindowState = Me.WindowState
        End If
    End Sub
    ''' <summary>
    ''' Every visibility change of the window re-evaluates the tray icon, passing True when the
    ''' window has become hidden.
    ''' </summary>
    Private Sub OnIsVisibleChanged(ByVal sender As Object, ByVal args As DependencyPropertyChangedEventArgs)
        CheckTrayIcon()
    End Sub
    Private Sub CheckTrayIcon()
        ShowTrayIcon(Not Me.IsVisible)
    End Sub
    ''' <summary>
    ''' If the icon's visibility already equals the requested value, the icon is hidden; otherwise
    ''' the icon and the open border are made visible. For example, hiding the window while the icon
    ''' is not visible (False against True) shows both.
    ''' </summary>
    Private Sub ShowTrayIcon(ByVal show As Boolean)
        If Me.TaskBarIcon.IsVisible = show Then
            Me.TaskBarIcon.Visibility = Windows.Visibility.Hidden
        Else
            Me.TaskBarIcon.Visibility = Windows.Visibility.Visible
            Me.bordeAbrir.Visibility = Windows.Visibility.Visible
        End If
    End Sub


    ''' <summary>
    ''' Asks the handshake endpoint on Variables.IPServer where this company and local are served,
    ''' and stores the whole response body as link1. All later API calls then go to that host. The
    ''' call is synchronous and any network error propagates to the caller.
    ''' </summary>
    Private Sub sincronizador()
        Dim st2 = ""

        Dim str2 = "http://" + Variables.IPServer + "/handshake.php?id=ubicar&emp=" + mihal + "&loc=" + mihalemp

        ' GetResponse throws a WebException on a network failure or an error status; nothing in
        ' this method catches it.
        Dim req2 As System.Net.WebRequest = System.Net.WebRequest.Create(str2)
        Dim resp2 As System.Net.WebResponse = req2.GetResponse()
        Dim sr2 As New System.IO.StreamReader(resp2.GetResponseStream())
        Using (sr2)
            st2 = sr2.ReadToEnd()
            sr2.Close()
        End Using
        link1 = st2

    End Sub

    Public Function conectarrstrprimeravez(ByVal varia As String) As String
        Dim str1 As String = Nothing
        str1 = "http://" + link1.Trim + varia
        Dim req1 As System.Net.WebRequest = System.Net.WebRequest.Create(str1)

        Dim resp1 As System.Net.WebResponse = req1.GetResponse()

        Dim sr1 As New System.IO.StreamReader(resp1.GetResponseStream())
        Dim st1 As String = Nothing


        Using (sr1)
            st1 = sr1.ReadToEnd()
            sr1.Close()
        End Using


        Return st1
    End Function

    ''' <summary>
    ''' Same request as conectarrstrprimeravez. All synchronisation code uses this one, including
    ''' the confirmation calls whose replies are discarded. When it is called from a worker, an
    ''' exception ends that worker's run unless a surrounding Try catches it.
    ''' </summary>
    Public Function ConectarrstrPrimeravezEmp(ByVal varia As String) As String
        Dim str1 As String = ""
        str1 = "http://" + link1.Trim + varia
        Dim req1 As System.Net.WebRequest = System.Net.WebRequest.Create(str1)

        Dim resp1 As System.Net.WebResponse = req1.GetResponse()

        Dim sr1 As New System.IO.StreamReader(resp1.GetResponseStream())
        Dim st1 As String = Nothing


        Using (sr1)
            st1 = sr1.ReadToEnd()
            sr1.Close()
        End Using


        Return st1
    End Function


    ''' <summary>
    ''' Same GET-and-read-body behaviour as the two functions above, built on link1 in the same way.
    ''' </summary>
    Public Function conectarrstr(ByVal varia As String) As String
        Dim str1 As String = Nothing
        str1 = "http://" + link1.Trim + varia
        Dim req1 As System.Net.WebRequest = System.Net.WebRequest.Create(str1)

        Dim resp1 As System.Net.WebResponse = req1.GetResponse()

        Dim sr1 As New System.IO.StreamReader(resp1.GetResponseStream())
        Dim st1 As String = Nothing


        Using (sr1)
            st1 = sr1.ReadToEnd()
            sr1.Close()
        End Using


        Return st1
    End Function


    ''' <summary>
    ''' Turns an API JSON reply into a DataSet. Json.NET first converts it to an XmlDocument, which
    ''' needs a single root property or it throws. The XML text is then loaded by
    ''' ConvertXMLToDataSet. Callers treat Tables(0) as the main records and Tables(1) as detail
    ''' lines.
    ''' </summary>
    Public Function jsonadataset(ByVal json As String) As DataSet

        ' The API returns this exact text when its SQL fails; it is not JSON, so it is mapped to
        ' Nothing before parsing is attempted.
        If json = "Error en la consulta SQL escritura" Then Return Nothing

        Dim doc As XmlDocument = JsonConvert.DeserializeXmlNode(json)
        Dim str As String
        Dim sw As New StringWriter()
        Dim writer As New XmlTextWriter(sw)
        doc.WriteTo(writer)
        str = sw.ToString()

        Return ConvertXMLToDataSet(str)
    End Function

    ''' <summary>
    ''' DataSet.ReadXml infers tables from repeated elements. Any exception while reading makes the
    ''' function return Nothing instead of throwing, and the reader is always closed in Finally.
    ''' </summary>
    Public Function ConvertXMLToDataSet(ByVal xmlData As String) As Data.DataSet
        Dim stream As StringReader = Nothing
        Dim reader As XmlTextReader = Nothing
        Try
            Dim xmlDS As New Data.DataSet()
            stream = New StringReader(xmlData)
            ' Load the XmlTextReader from the stream
            reader = New XmlTextReader(stream)
            ' With no resolver, external DTDs and entities referenced by the XML are not fetched
            ' while it is read.
            reader.XmlResolver = Nothing
            xmlDS.ReadXml(reader)
            Return xmlDS
        Catch
            Return Nothing
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Doubles each apostrophe so the value can sit inside a quoted SQL literal; for example O'Neil
    ''' becomes O''Neil. Numeric fields are concatenated without this.
    ''' </summary>
    Private Function ComillasSql(ByVal valor As String) As String
        Return valor.Replace("'", "''")
    End Function

#End Region


    ''' <summary>
    ''' Only hides the window; the resulting visibility change brings up the tray icon, and the
    ''' timers and workers keep running.
    ''' </summary>
    Private Sub btn_Minimizar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_Minimizar.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' End stops the whole process at once, without closing events and without waiting for a
    ''' running background worker.
    ''' </summary>
    Private Sub btn_Cerrar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_Cerrar.Click
        End
    End Sub


    ''' <summary>
    ''' Reads the ruta node of wingenser.xml in the application folder into Variables.IPServer and
    ''' link1, and shows it in the title. If the file is missing, both stay unchanged. Any error,
    ''' such as a missing node giving a null InnerText access, is swallowed.
    ''' </summary>
    Public Sub cargawingenser()

        Try
            Dim xmDocLoad As New System.Xml.XmlDocument
            xmDocLoad.XmlResolver = Nothing
            ' Be sure to fully qualified path.
            Dim Archivo As String

            Archivo = AppDomain.CurrentDomain.BaseDirectory & "wingenser.xml"
            If System.IO.File.Exists(Archivo) Then

                xmDocLoad.Load(Archivo)

                Dim nvariable As System.Xml.XmlNode = xmDocLoad.SelectSingleNode("/alritix/Valores/ruta")
                IPServer = nvariable.InnerText
                link1 = nvariable.InnerText
                Me.Title = "Sincronizador Alritix 3.0 -" & link1
            End If
        Catch Eex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Start-up sequence. The indicators are hidden and the logs attached first, so agregarlinea
    ''' has a document to write to. CargarVariablesServicios then loads the password into con before
    ''' it is copied into the password box. The values from sincronizargen.xml follow, and
    ''' cargawingenser runs last so its ruta overrides the link1 set from Variables.IPServer.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        SemApi.Visibility = Windows.Visibility.Hidden
        SemBaj.Visibility = Windows.Visibility.Hidden
        SemSub.Visibility = Windows.Visibility.Hidden
        SemPing.Visibility = Windows.Visibility.Hidden
        myFlowDoc.FlowDirection = FlowDirection.LeftToRight
        myFlowDocBajar.FlowDirection = FlowDirection.LeftToRight
        ' Timer3 hides the window 100 ms after loading; Timer2 stays stopped until a manual sync
        ' or a worker completion starts it.
        Timer3.Start()
        Timer2.Stop()
        Dim cadenapri As New CadenaConexionPostgres
        link1 = Variables.IPServer
        txt_password.IsEnabled = False
        txt_servidor.IsEnabled = False
        txt_base.IsEnabled = False
        btn_guardar.IsEnabled = False

        Me.rich_txt_log.Document = Me.myFlowDoc

        Me.log_bajada.Document = Me.myFlowDocBajar


        Me.agregarlinea("Inicia el Sistema", EstadoSubida.d_Correcto)

        Me.agregarlineaBajada("Inicia el Sistema", EstadoSubida.d_Correcto)

        CargarVariablesServicios()
        Dim Archivo As String
        Archivo = AppDomain.CurrentDomain.BaseDirectory & "\sincronizargen.xml"
        If System.IO.File.Exists(Archivo) Then
            Me.agregarlinea("Detecta Archivo")
            Dim xDoc As New XmlDocument
            xDoc.XmlResolver = Nothing
            xDoc.Load(Archivo)

            ' The ruta node fills the server box, con.HostPostgres and the access path of
            ' cadenapri; setting the box text also fires txt_servidor_TextChanged, which copies it
            ' into cadenaconexion.
            Dim xenv As System.Xml.XmlNode = xDoc.SelectSingleNode("/alritix/Valores/ruta")
            txt_servidor.Text = xenv.InnerText


            con.HostPostgres = xenv.InnerText


            ' The password shown here comes from servicio.xml through CargarVariablesServicios,
            ' not from sincronizargen.xml.
            txt_password.Password = con.PassPostgres

            cadenapri.DataBaseAcces = xenv.InnerText

            xenv = xDoc.SelectSingleNode("/alritix/Valores/base")

            ' The box shows the base number behind a label. Its TextChanged handler copies that
            ' whole labelled text into cadenaconexion, while NombreBase and con receive only the
            ' raw value.
            txt_base.Text = "Número de base centralizada: " & xenv.InnerText
            NombreBase = xenv.InnerText

            con.DataBasePostgres = xenv.InnerText

            cadenapri.cargacadenaacces()
            cargawingenser()
            ' minimiza restarts Timer3, so the window hides again once this handler returns.
            minimiza()
            minuto = 0
            minutox = 0
        Else
            ' Without sincronizargen.xml the sync button stays disabled; the user has to enter and
            ' save the settings through btn_cambiarruta and btn_guardar, which take effect on the
            ' next start.
            Me.agregarlinea("No detecta Sincronizargen", EstadoSubida.c_Problema)
            lbl_mensajes.Content = "Por favor asignar la ruta de la base de datos"
            txt_base.Text = "Ingresar la base de datos"
            btn_sincronizar.IsEnabled = False
        End If



    End Sub

    ''' <summary>
    ''' Loads the Postgres password from the p node of servicio.xml into con. If the file is
    ''' missing, it shows a critical message and start-up carries on without a password. A missing
    ''' node throws inside the Loaded handler.
    ''' </summary>
    Private Sub CargarVariablesServicios()

        ' Be sure to fully qualified path.
        Dim Archivo As String
        Archivo = AppDomain.CurrentDomain.BaseDirectory & "servicio.xml"
        If System.IO.File.Exists(Archivo) Then
            Dim xDoc As New XmlDocument
            xDoc.XmlResolver = Nothing
            xDoc.Load(Archivo)

            Dim xenv As System.Xml.XmlNode = xDoc.SelectSingleNode("/alritix/Valores/p")
            con.PassPostgres = xenv.InnerText


        Else
            MsgBox("No se puede encontra el archivo servicios,Verifique la exitencia de ese archivo", MsgBoxStyle.Critical)

        End If
    End Sub


    ''' <summary>
    ''' Initialized fires before Loaded, so both timers already have their interval and Tick handler
    ''' when Loaded starts Timer3. The Xceed Zip and Ftp licence keys are also set here, before any
    ''' component from those libraries is used.
    ''' </summary>
    Private Sub MainWindow_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized

        Xceed.Zip.Licenser.LicenseKey = "XCEED-LICENSE-KEY"
        Xceed.Ftp.Licenser.LicenseKey = "XCEED-LICENSE-KEY"

        Timer2.Interval = TimeSpan.FromMinutes(30)
        Timer3.Interval = TimeSpan.FromMilliseconds(100)
        AddHandler Timer2.Tick, AddressOf Timer2_Tick
        AddHandler Timer3.Tick, AddressOf Timer3_Tick
    End Sub


    ''' <summary>
    ''' Unlocks the connection fields and clears them. Clearing does not change cadenaconexion,
    ''' because the change handlers ignore blank values.
    ''' </summary>
    Private Sub btn_cambiarruta_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_cambiarruta.Click
        txt_password.IsEnabled = True
        txt_servidor.IsEnabled = True
        txt_base.IsEnabled = True
        txt_password.Password = ""
        txt_servidor.Text = ""
        txt_base.Text = ""
        btn_guardar.IsEnabled = True
    End Sub

    Private Sub btn_conectar_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_conectar.Click

    End Sub

    ''' <summary>
    ''' Only non-blank edits are copied into cadenaconexion, so emptying the box keeps the previous
    ''' host.
    ''' </summary>
    Private Sub txt_servidor_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txt_servidor.TextChanged

        If txt_servidor.Text.Trim <> String.Empty Then

            cadenaconexion.HostPostgres = txt_servidor.Text
        End If
    End Sub

    ''' <summary>
    ''' Same rule for the database: a blank or space-only text leaves
    ''' cadenaconexion.DataBasePostgres unchanged.
    ''' </summary>
    Private Sub txt_base_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txt_base.TextChanged
        If txt_base.Text.Trim <> String.Empty Then


            cadenaconexion.DataBasePostgres = txt_base.Text
        End If
    End Sub

    ''' <summary>
    ''' Same rule for the password: a blank entry keeps the earlier value.
    ''' </summary>
    Private Sub txt_password_PasswordChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txt_password.PasswordChanged
        If txt_password.Password.Trim <> String.Empty Then

            cadenaconexion.PassPostgres = txt_password.Password
        End If
    End Sub

    ''' <summary>
    ''' Restarts the 100 ms hide timer and always returns "OK".
    ''' </summary>
    Private Function minimiza() As String

        Timer3.Start()
        Return "OK"
    End Function

    ''' <summary>
    ''' Starts the periodic timer and runs a download immediately. If a tick arrives while that
    ''' download is still running, sincronizadatosabajo returns without starting a second run.
    ''' </summary>
    Private Sub btn_sincro_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_sincro.Click
        Timer2.Start()
        minutox = 0
        Me.sincronizadatosabajo()

    End Sub


    ''' <summary>
    ''' Rewrites sincronizargen.xml from the three boxes. In this class btn_guardar is only enabled
    ''' by btn_cambiarruta, which clears the boxes first, so the saved base is what the user typed.
    ''' The new values are read back only by MainWindow_Loaded on the next start.
    ''' </summary>
    Private Sub btn_guardar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_guardar.Click
        Dim Archivo As String
        Archivo = AppDomain.CurrentDomain.BaseDirectory & "\sincronizargen.xml"
        If System.IO.File.Exists(Archivo) Then
            System.IO.File.Delete(Archivo)

        End If
        Dim xdocSrc As IO.StreamWriter
        xdocSrc = New IO.StreamWriter(Archivo)
        xdocSrc.WriteLine("<alritix>")
        xdocSrc.WriteLine("<Valores>")

        ' SecurityElement.Escape turns <, >, &, quotes and apostrophes into XML entities, so typed
        ' values cannot break the element structure.
        xdocSrc.WriteLine("<ruta>" + Security.SecurityElement.Escape(txt_servidor.Text.Trim) + "</ruta>")
        xdocSrc.WriteLine("<pass>" + Security.SecurityElement.Escape(txt_password.Password.Trim) + "</pass>")
        xdocSrc.WriteLine("<base>" + Security.SecurityElement.Escape(txt_base.Text.Trim) + "</base>")

        xdocSrc.WriteLine("</Valores>")
        xdocSrc.WriteLine("</alritix>")

        xdocSrc.Close()
        MessageBox.Show("Datos Guardados con éxito")
        txt_base.IsEnabled = False
        txt_password.IsEnabled = False
        txt_servidor.IsEnabled = False

    End Sub

    Private Sub btn_sincronizar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_sincronizar.Click

    End Sub
    ''' <summary>
    ''' Stops itself before starting both downloads, so no further tick happens until one of the
    ''' completion handlers restarts the timer. Both calls return at once, because the work runs on
    ''' BgBajar and BgCompras.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As EventArgs)

        minutox += 1
        If minutox = 40 Then
            minutox = 0
        End If
        Timer2.Stop()

        sincronizadatosabajo()
        sincronizacomprasabajo()

    End Sub
    ''' <summary>
    ''' Runs once after start-up or after minimiza: hides the window and stops, so the timer does
    ''' not keep firing.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Me.Hide()
        Timer3.Stop()

    End Sub

#Region "Métodos de Subida"
    Private Sub BgSubir_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BgSubir.DoWork


    End Sub
    ''' <summary>
    ''' Runs on the UI thread; the progress percentage carries the EstadoSubida value used to colour
    ''' the log line.
    ''' </summary>
    Private Sub BgSubir_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BgSubir.ProgressChanged
        Dim A As String = Convert.ToString(e.UserState)
        agregarlinea(A, e.ProgressPercentage)

    End Sub
    ''' <summary>
    ''' Switches the upload indicator off, resets both counters, restarts the periodic timer and
    ''' re-enables the sync button.
    ''' </summary>
    Private Sub BgSubir_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgSubir.RunWorkerCompleted
        Semaforo(Semaforos.Subida, False)
        Me.minuto = 0
        Me.minutox = 0
        Timer2.Start()

        btn_sincronizar.IsEnabled = True
    End Sub
#End Region

#Region "facturacion"
    ''' <summary>
    ''' Appends one coloured line to the upload log. Each line has the form "n:date: text|Estado"
    ''' with Estado as a number. It must run on the UI thread because it touches the FlowDocument
    ''' and the RichTextBox.
    ''' </summary>
    Private Sub agregarlinea(ByVal nuevalinea As String, Optional ByVal Estado As Integer = 0)

        Dim par As Documents.Paragraph

        ' The counter is checked before adding a line, so the document is swapped once it holds
        ' 501 lines (numbered 0 to 500); numbering then restarts at 0 in a new document.
        If lineas > 500 Then
            Me.myFlowDoc = New FlowDocument
            myFlowDoc.FlowDirection = FlowDirection.LeftToRight
            Me.rich_txt_log.Document = Me.myFlowDoc
            lineas = 0
        End If

        par = New Documents.Paragraph(New Documents.Run(lineas.ToString + ":" + Date.Now.ToString & ": " & nuevalinea & "|" & Estado))
        ' Colours follow the state: red text for c_Problema, dark green for d_Correcto, white on
        ' red for g_critico, and black on white for the other listed states and any unlisted
        ' value.
        If Estado = EstadoSubida.a_Incio Then
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.b_IniciaProceso Then
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.c_Problema Then
            par.Foreground = Brushes.Red
            par.Background = Brushes.White

        ElseIf Estado = EstadoSubida.d_Correcto Then
            par.Foreground = Brushes.DarkGreen
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.e_TerminaProceso Then
            par.Foreground = Brushes.Black
            par.Background = Brushes.White

        ElseIf Estado = EstadoSubida.f_Fin Then
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.g_critico Then
            par.Foreground = Brushes.White
            par.Background = Brushes.Red

        Else
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        End If

        myFlowDoc.Blocks.Add(par)
        rich_txt_log.CaretPosition = rich_txt_log.Document.ContentEnd
        rich_txt_log.ScrollToEnd()
        lineas += 1
    End Sub
#End Region

#Region "métodosdebajada"
    ''' <summary>
    ''' Runs off the UI thread. It fetches the list of locals (API id 10), then for each local syncs
    ''' tables 0 to 3 in order: clientes, formulaciones, facturacion, caja. Formulaciones must come
    ''' before facturacion because consumo rows look up formulaciones. An exception from the list
    ''' request ends the run, and RunWorkerCompleted still switches the indicator off and restarts
    ''' Timer2.
    ''' </summary>
    Private Sub BgBajar_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BgBajar.DoWork



        BgBajar.ReportProgress(EstadoSubida.a_Incio, "Inicia Sincronizacion Local")
        Dim apiret As String = ConectarrstrPrimeravezEmp("/apiConfiguracion.php?id=10&idempresa=" & NombreBase)
        Dim data As DataSet = jsonadataset(apiret)
        soloprimerlocal = 0
        If data IsNot Nothing Then

            If data.Tables.Count > 0 Then
                For Each row As DataRow In data.Tables(0).Rows()
                    soloprimerlocal += 1
                    ' A Visual Basic local declared inside a loop body without an initializer
                    ' keeps its value between iterations, so i counts 1, 2, 3 across rows and only
                    ' the first row sets primerlocal.
                    Dim i As Integer
                    i += 1
                    If i = 1 Then
                        primerlocal = row(1).ToString
                    End If
                    Dim nombretabla As Integer = 0

                    For nombretabla = 0 To 3
                        BgBajar.ReportProgress(EstadoSubida.b_IniciaProceso, "Inicia Sincronizacion Local:" & row("local").ToString & " Tabla:" & nombretabla)
                        Dim resultado As String = sincronizatablaabajo(nombretabla, row("local").ToString, row("id").ToString)
                        ' The result is a chain of entries, each ending in "|"; the final "|" is
                        ' dropped. Any non-empty result, including success entries, is logged as
                        ' c_Problema.
                        If resultado.Length > 0 Then
                            resultado = resultado.Substring(0, resultado.Length - 1)
                            BgBajar.ReportProgress(EstadoSubida.c_Problema, resultado)
                        End If

                        BgBajar.ReportProgress(EstadoSubida.e_TerminaProceso, "Finaliza Sincronizacion tabla Local:" & row("local").ToString)
                    Next

                Next
            End If
        End If
        BgBajar.ReportProgress(EstadoSubida.f_Fin, "Fin Sincronizacion Local")

    End Sub
    Private Sub BgBajar_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BgBajar.ProgressChanged
        Dim A As String = Convert.ToString(e.UserState)
        agregarlineaBajada(A, e.ProgressPercentage)

    End Sub
    ''' <summary>
    ''' Switches the download indicator off and restarts the periodic timer, whether the run ended
    ''' normally or by an exception.
    ''' </summary>
    Private Sub BgBajar_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgBajar.RunWorkerCompleted

        Semaforo(Semaforos.Bajada, False)

        Timer2.Start()

    End Sub

    ''' <summary>
    ''' Works the same way as agregarlinea but writes to the download log. It also receives the
    ''' purchase worker's progress, and the same 500-line swap and colour rules apply.
    ''' </summary>
    Private Sub agregarlineaBajada(ByVal nuevalinea As String, Optional ByVal Estado As EstadoSubida = EstadoSubida.a_Incio)

        Dim par As Documents.Paragraph

        If lineasBajada > 500 Then
            Me.myFlowDocBajar = New FlowDocument
            myFlowDocBajar.FlowDirection = FlowDirection.LeftToRight
            Me.log_bajada.Document = Me.myFlowDocBajar
            lineasBajada = 0
        End If

        par = New Documents.Paragraph(New Documents.Run(lineasBajada.ToString + ":" + Date.Now.ToString & ": " & nuevalinea & "|" & Estado))
        If Estado = EstadoSubida.a_Incio Then
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.b_IniciaProceso Then
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.c_Problema Then
            par.Foreground = Brushes.Red
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.d_Correcto Then
            par.Foreground = Brushes.DarkGreen
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.e_TerminaProceso Then
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.f_Fin Then
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        ElseIf Estado = EstadoSubida.g_critico Then
            par.Foreground = Brushes.White
            par.Background = Brushes.Red
        Else
            par.Foreground = Brushes.Black
            par.Background = Brushes.White
        End If

        myFlowDocBajar.Blocks.Add(par)
        log_bajada.CaretPosition = log_bajada.Document.ContentEnd
        log_bajada.ScrollToEnd()
        lineasBajada += 1
    End Sub

    ''' <summary>
    ''' IsBusy check keeps a button click and a timer tick from starting a second download while one
    ''' runs; the indicator is switched on before the worker starts.
    ''' </summary>
    Private Sub sincronizadatosabajo()
        If BgBajar.IsBusy Then Exit Sub
        BgBajar.WorkerReportsProgress = True
        Semaforo(Semaforos.Bajada, True)
        BgBajar.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Downloads one table for one local and returns log entries "state~message|". It requests
    ''' batches with API id 12 + nombretabla (12 to 15) until the reply has no tables or every row
    ''' of a batch fails to insert. Each row is inserted into the local table named tipoingreso +
    ''' nombrelocal if no row with that idreal exists. It is then confirmed back to the API with id
    ''' + 100000. Example: nombretabla 2 uses id 14, table facturacion plus the local name, and
    ''' confirmation id 100014.
    ''' </summary>
    Private Function sincronizatablaabajo(ByVal nombretabla As Integer, ByVal nombrelocal As String, ByVal idlocal As String) As String

        Dim i As Long = 0

        Dim b As Long = 0

        Dim idapi As Long = 0
        Dim strsql As String = ""
        Dim strsql2 As String = ""
        Dim tarje As String = ""
        Dim sql As String = ""
        Dim efectivo As Double = 0.0
        Dim sobrante As Double = 0.0
        Dim faltante As Double = 0.0
        Dim descuento As Double = 0.0
        Dim tipoingreso As String = ""
        Dim porcobrar As String = ""

        Dim respuesta As String = ""
        Dim tarjetasi As Boolean = False
        Dim bancosi As Boolean = False
        Dim anulada As Boolean = False
        Dim clientehistorial As String = ""
        Dim valorcheque As String = ""
        Dim listaclientes As String = ""
        Dim valortarjeta As String = ""
        Dim nombretarjeta As String = ""
        Dim subiva12bruto As Double = 0.0
        Dim subiva0bruto As Double = 0.0
        Dim ivabruto As Double = 0.0
        Dim autorizacion As String = ""

        Dim idrealformulado As Long = 0
        Dim conx As New Cls_Conexion

        Dim cantidadtablas As Integer = -1

        Dim cheque As String = ""
        Dim selecanula As String = ""
        Dim contineidclientes As Boolean = False
        Dim sinhorasalida As Boolean = False

        Try

            idapi = 12 + nombretabla
            Select Case nombretabla

                Case 0
                    tipoingreso = "clientes"
                Case 1
                    tipoingreso = "formulaciones"
                Case 2
                    tipoingreso = "facturacion"
                Case 3
                    tipoingreso = "caja"

            End Select
            ' Clientes and formulaciones are downloaded only for the first local; later locals
            ' jump to siguiente, where nothing happens because contineidclientes is still False
            ' for them.
            If soloprimerlocal > 1 And (nombretabla = 0 Or nombretabla = 1) Then
                GoTo siguiente
            End If
            ' Starting at -1 makes the loop run at least once. It repeats because the API keeps
            ' sending rows until they are confirmed, and it ends when a reply parses to zero
            ' tables or the whole batch fails.
            While cantidadtablas <> 0
                listaclientes = ""
                b = 0
                Dim re As String = Me.ConectarrstrPrimeravezEmp("/apiConfiguracion.php?idempresa=" & NombreBase & "&local=" & idlocal & "&id=" & idapi)


                Dim dataFac As DataSet = jsonadataset(re)
                ' If jsonadataset returned Nothing, this access throws; the Catch below turns that
                ' into a g_critico entry and this table's sync ends.
                cantidadtablas = dataFac.Tables.Count
                If cantidadtablas > 0 Then

                    i = dataFac.Tables(0).Rows.Count
                    Dim fallidos As Long = 0

                    For Each row As DataRow In dataFac.Tables(0).Rows()
                        ' Column 0 of the API row is the remote id and is matched against idreal
                        ' to detect rows already copied.
                        strsql = "select * from " & tipoingreso & nombrelocal & " where idreal=" & row(0).ToString


                        Dim rn As DataSet = conx.Dsacces(strsql, "retorna")

                        If rn.Tables(0).Rows.Count = 0 Then

                            Select Case nombretabla

                                Case 2

                                    If row("efectivo").ToString.Length = 0 Then
                                        efectivo = 0


                                    Else
                                        ' Val reads the leading number with "." as the decimal
                                        ' separator regardless of culture: "12.50" gives 12.5, and
                                        ' text with no leading number gives 0.
                                        efectivo = Val(row("efectivo").ToString)

                                    End If

                                    If row("tarjetasi").ToString.Length = 0 Then
                                        tarjetasi = False
                                        valortarjeta = "0"

                                    Else
                                        tarjetasi = True
                                        ' The field has the form "value|code"; for "25.00|1",
                                        ' valortarjeta is "25.00" and the code is "1". Text
                                        ' without "|" makes par(1) throw, which ends this table's
                                        ' sync through the Catch below.
                                        Dim par() As String = row("tarjetasi").ToString.Split("|"c)
                                        valortarjeta = par(0)

                                        Dim codigotarjeta As String = par(1)
                                        ' Codes 1 to 5 and 7 map to fixed card names; any other
                                        ' code leaves nombretarjeta as it was for the previous
                                        ' row, or empty for the first.
                                        If codigotarjeta = "1" Then
                                            nombretarjeta = "Visa"
                                        ElseIf codigotarjeta = "2" Then
                                            nombretarjeta = "Dinners"
                                        ElseIf codigotarjeta = "3" Then
                                            nombretarjeta = "AmEx"
                                        ElseIf codigotarjeta = "4" Then
                                            nombretarjeta = "MCard"
                                        ElseIf codigotarjeta = "5" Then
                                            nombretarjeta = "Discover"
                                        ElseIf codigotarjeta = "7" Then
                                            nombretarjeta = "Otra"


                                        End If


                                    End If
                                    If row("bancosi").ToString.Length = 0 Then
                                        bancosi = False
                                        valorcheque = "0"

                                    Else
                                        bancosi = True
                                        valorcheque = row("bancosi").ToString
                                    End If
                                    If row("porcobrar").ToString.Length = 0 Then
                                        porcobrar = "0"
                                    Else

                                        porcobrar = row("porcobrar").ToString

                                    End If
                                    If row("clienteshis").ToString.Length = 0 Then
                                        clientehistorial = ""

                                    Else

                                        clientehistorial = row("clienteshis").ToString
                                    End If
                                    If row("descuento").ToString.Length = 0 Then
                                        descuento = 0
                                    Else

                                        descuento = Val(row("descuento").ToString)
                                    End If

                                    ' Only the exact Postgres text "f" means not annulled; an
                                    ' empty value or any other text marks the invoice as annulled.
                                    If row("anulada").ToString = "f" Then
                                        anulada = False
                                    Else
                                        anulada = True

                                    End If

                                    If row("sub12").ToString.Length = 0 Then
                                        subiva12bruto = 0


                                    Else
                                        subiva12bruto = Val(row("sub12").ToString)

                                    End If


                                    If row("sub0").ToString.Length = 0 Then
                                        subiva0bruto = 0


                                    Else
                                        subiva0bruto = Val(row("sub0").ToString)

                                    End If

                                    If row("autorizacion").ToString.Length = 0 Then
                                        autorizacion = ""


                                    Else
                                        autorizacion = row("autorizacion").ToString

                                    End If

                                    If row("iva").ToString.Length = 0 Then
                                        ivabruto = 0


                                    Else
                                        ivabruto = Val(row("iva").ToString)

                                    End If

                                    ' Doubles are formatted in the current culture, and
                                    ' Replace(",", ".") turns a decimal comma into a point for
                                    ' SQL; for example 12,5 becomes 12.5. Booleans are written as
                                    ' True or False, which Postgres accepts as boolean keywords.
                                    ' Fecha is stored in both fecha and fechasolo, and cortesia
                                    ' and cobradocor are fixed at 0. Total, subtotal, vuelto,
                                    ' idcliente and factura_no go in as received, so an empty
                                    ' value leaves a gap in the value list.
                                    strsql = "insert into " & tipoingreso & nombrelocal & " (idreal,idcliente,fecha,total,subtotal,iva,prefactura,facturano,vuelto,efectivo,tarjetasi,bancosi,porcobrar,clienteshis,fechasolo,cortesia,cobradocor,descuento,anulada,subconiva,subsiniva,autorizacion) values(" & row("id").ToString & "," & row("idcliente").ToString & ",'" & ComillasSql(row("fecha").ToString) & "'," & row("total").ToString & "," & row("subtotal").ToString & "," & ivabruto.ToString.Replace(",", ".") & ",'" & ComillasSql(row("prefactura").ToString) & "'," & row("factura_no").ToString & "," & row("vuelto").ToString & "," & efectivo.ToString.Replace(",", ".") & "," & tarjetasi & "," & bancosi & "," & porcobrar & ",'" & ComillasSql(clientehistorial) & "','" & ComillasSql(row("fecha").ToString) & "',0,0," & descuento.ToString.Replace(",", ".") & "," & anulada & "," & subiva12bruto.ToString.Replace(",", ".") & "," & subiva0bruto.ToString.Replace(",", ".") & ",'" & ComillasSql(autorizacion.Replace(",", ".")) & "')"
                                Case 3

                                    ' The sign of column 3 chooses the side: -4.5 gives sobrante 0
                                    ' and faltante 4.5, while 3 gives sobrante 3 and faltante 0.
                                    If Val(row(3).ToString) >= 0 Then
                                        sobrante = Val(row(3).ToString)
                                        faltante = 0
                                    Else
                                        sobrante = 0
                                        faltante = Val(row(3).ToString) * (-1)

                                    End If
                                    ' An empty exit time drops horasalida from the insert, so that
                                    ' column takes its table default.
                                    If Not row(2).ToString.Length = 0 Then
                                        sinhorasalida = False
                                    Else
                                        sinhorasalida = True
                                    End If
                                    If sinhorasalida = True Then


                                        strsql = "insert into " & tipoingreso & nombrelocal & " (idreal,horaingreso,sobrante,faltante) values(" & row(0).ToString & ",'" & ComillasSql(row(1).ToString) & "'," & sobrante.ToString.Replace(",", ".") & "," & faltante.ToString.Replace(",", ".") & ")"


                                    Else

                                        strsql = "insert into " & tipoingreso & nombrelocal & " (idreal,horaingreso,horasalida,sobrante,faltante) values(" & row(0).ToString & ",'" & ComillasSql(row(1).ToString) & "','" & ComillasSql(row(2).ToString) & "'," & sobrante.ToString.Replace(",", ".") & "," & faltante.ToString.Replace(",", ".") & ")"
                                    End If
                                Case 0
                                    ' Local id and idreal are both set to the remote id. That is
                                    ' why facturacion can later find a formulation with "where
                                    ' id=" using the remote idformulado.
                                    strsql = "insert into " & tipoingreso & nombrelocal & " (id,idreal,cedula,nombre,apellido) values(" & row(0).ToString & "," & row(0).ToString & ",'" & ComillasSql(row(1).ToString) & "','" & ComillasSql(row(2).ToString) & "','" & ComillasSql(row(3).ToString) & "')"
                                Case 1
                                    strsql = "insert into " & tipoingreso & nombrelocal & " (id,idreal,formulacion,idcategoriaitem) values(" & row(0).ToString & "," & row(0).ToString & ",'" & ComillasSql(row(1).ToString) & "'," & row(2).ToString & ")"
                            End Select
                            ' Insertar

                            If conx.Retornaboolean(strsql) Then
                                ' Successful client inserts are collected into one comma list for
                                ' a single confirmation. b also counts clients already present, so
                                ' the last element has no comma only when the final row of the
                                ' batch is inserted. For example, with 3 rows where the second
                                ' exists: "10," then b=2, then "10,12".
                                If tipoingreso = "clientes" Then
                                    contineidclientes = True
                                    b += 1
                                    If Not b = i Then
                                        listaclientes = listaclientes & row(0).ToString & ","
                                    Else
                                        listaclientes += row(0).ToString

                                    End If


                                ElseIf tipoingreso = "formulaciones" Then
                                    contineidclientes = True
                                Else

                                    ' The highest id in the table is taken as the id of the row
                                    ' just inserted; this holds only while nothing else inserts
                                    ' into that table in between.
                                    strsql = "select max(id) from " & tipoingreso & nombrelocal & ""
                                    Dim tbl As DataSet = conx.Dsacces(strsql, "retornaid")
                                    If tbl.Tables(0).Rows.Count > 0 Then
                                        For Each rowr As DataRow In tbl.Tables(0).Rows()
                                            ' For invoices only: every row of Tables(1) becomes a
                                            ' consumo line for this invoice id, followed by the
                                            ' card and cheque rows when the invoice has them.
                                            If nombretabla = 2 Then
                                                'se verifica datos para ingresar tarjeta y forma

                                                If dataFac.Tables.Count > 1 Then

                                                    For Each rowf As DataRow In dataFac.Tables(1).Rows()

                                                        sql = "select id from formulaciones" & primerlocal & " where id=" & rowf("idformulado").ToString

                                                        ' Reset for each detail row, so a formulation not
                                                        ' found in the first local's table is stored as 0.
                                                        idrealformulado = 0

                                                        Dim misreal As DataSet = conx.Dsacces(sql, "idAcces")
                                                        If misreal.Tables(0).Rows.Count > 0 Then
                                                            For Each filase As DataRow In misreal.Tables(0).Rows()
                                                                idrealformulado = CLng(filase("id").ToString)


                                                            Next

                                                        End If




                                                        ' The result of this insert is not checked, and the
                                                        ' invoice counts as correct either way.
                                                        strsql2 = "insert into consumo" & nombrelocal & " (idformulado,preciohis,cantidad,idfactura,multi) values (" & idrealformulado & "," & rowf("preciohis").ToString & "," & rowf("cantidad").ToString & "," & rowr(0).ToString & ",'1');"


                                                        If conx.Retornaboolean(strsql2) Then


                                                        End If
                                                    Next
                                                End If
                                                'Si es con tarjeta
                                                If tarjetasi = True Then

                                                    tarje = "insert into tarjetas" & nombrelocal & " (tarjeta,valor,idfactura) values ('" & nombretarjeta & "'," & valortarjeta & "," & rowr(0).ToString & ");"
                                                    If conx.Retornaboolean(tarje) Then


                                                    End If
                                                End If
                                                If bancosi = True Then


                                                    ' The bank name is a fixed literal; only the amount
                                                    ' comes from the API row.
                                                    cheque = "insert into cheques" & nombrelocal & " (banco,valor,idfactura) values ('Pichincha'," & valorcheque & "," & rowr(0).ToString & ");"
                                                    If conx.Retornaboolean(cheque) Then



                                                    End If

                                                End If

                                            End If
                                            ' The confirmation sends the local id (miid) with the
                                            ' remote id, so the API stops returning this row in
                                            ' later batches.
                                            respuesta = respuesta & EstadoSubida.d_Correcto & "~Registo actualizado Correctamente" & "|"
                                            ConectarrstrPrimeravezEmp("/apiConfiguracion.php?idempresa=" & NombreBase & "&miid=" & rowr(0).ToString & "&idreal=" & row(0).ToString & "&id=" & idapi + 100000)

                                        Next
                                    End If

                                End If
                            Else
                                ' A failed insert is not confirmed, so the row comes back in the
                                ' next batch; fallidos lets the loop stop when the whole batch
                                ' fails.
                                respuesta = respuesta & EstadoSubida.c_Problema & "~Error en actualizar el registro con id: " & row(0).ToString & "|"
                                fallidos += 1

                            End If

                        Else
                            If tipoingreso = "clientes" Then
                                b += 1
                            End If
                            ' A row already present locally is confirmed with its existing local
                            ' id, so it is not sent again.
                            For Each filare As DataRow In rn.Tables(0).Rows
                                ConectarrstrPrimeravezEmp("/apiConfiguracion.php?idempresa=" & NombreBase & "&miid=" & filare(0).ToString & "&idreal=" & row(0).ToString & "&id=" & idapi + 100000)


                            Next
                            respuesta = respuesta & "Registro actualizado Correctamente" & row(0).ToString & "|"
                        End If
                    Next
                    ' Clients are confirmed once per batch with the list built above; the other
                    ' tables were confirmed row by row.
                    If tipoingreso = "clientes" Then
                        ConectarrstrPrimeravezEmp("/apiConfiguracion.php?idempresa=" & NombreBase & "&idreal=" & listaclientes & "&id=" & idapi + 100000)


                    End If
                    ' Los registros que no se insertan no se confirman y vuelven en la siguiente consulta
                    If fallidos = i Then Exit While


                End If

            End While
siguiente:
            ' Reached only by the first local when at least one client or formulation was
            ' inserted. It copies the updated table to every other local by dropping that local's
            ' table and recreating it with SELECT INTO. Locals whose column 1 equals the literal
            ' below are skipped, and a failed drop does not stop the copy.
            If tipoingreso = "clientes" Or tipoingreso = "formulaciones" Then
                If contineidclientes = True Then

                    strsql = "select * from localdeventa where localdeventa<>'" + ComillasSql(nombrelocal) + "'"
                    Dim tbllocalprincipal As DataSet = conx.Dsacces(strsql, "localesacces")
                    If tbllocalprincipal.Tables(0).Rows.Count > 0 Then
                        For Each rowloc As DataRow In tbllocalprincipal.Tables(0).Rows()

                            If Not rowloc(1).ToString = "<local original>" Then
                                selecanula = "drop table " + tipoingreso + rowloc(1).ToString
                                contineidclientes = conx.Retornaboolean(selecanula)
                                selecanula = "select * into " & tipoingreso & rowloc(1).ToString & " from " & tipoingreso & nombrelocal
                                contineidclientes = conx.Retornaboolean(selecanula)

                            End If
                        Next
                    End If

                End If

            End If


        Catch ex As Exception
            ' Any exception ends this table's sync; the entries gathered so far are kept and a
            ' critical entry with the message is added.
            respuesta = respuesta & EstadoSubida.g_critico & "~Error:Tablas:" & tipoingreso & " " & nombrelocal & ":" & ex.Message & "|"

        Finally

        End Try
        Return respuesta
    End Function
#End Region
    ''' <summary>
    ''' Manual download; does nothing if a download is already running.
    ''' </summary>
    Private Sub btnSincroniza_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSincroniza.Click

        sincronizadatosabajo()
    End Sub

    ''' <summary>
    ''' Manual purchase download; does nothing while the purchase worker is busy.
    ''' </summary>
    Private Sub btncompras_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btncompras.Click
        sincronizacomprasabajo()
    End Sub

#Region "Compras"
    ''' <summary>
    ''' Same IsBusy check as the sales download, so overlapping runs are avoided; progress reporting
    ''' is switched on before starting.
    ''' </summary>
    Private Sub sincronizacomprasabajo()
        If BgCompras.IsBusy Then Exit Sub
        BgCompras.WorkerReportsProgress = True
        BgCompras.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Pulls purchases in batches from API id 19. Each purchase is inserted into compras, its new
    ''' local id is taken as the highest id, its detail lines are inserted into detallecompras, and
    ''' it is confirmed with id 100019. Nothing here catches exceptions, so a failing request, a
    ''' failing lookup or a missing detail table ends the worker run.
    ''' </summary>
    Public Sub sincronizacompras()

        Dim strsql As String = ""
        Dim strsql2 As String = ""
        Dim miselect As String = ""
        Dim cantidadcompras As Integer = -1

        Dim idreal As String = ""
        Dim subtotal As Double = 0.0
        Dim subtotalsiniva As Double = 0.0
        Dim descuento As Double = 0.0
        Dim descuentosi As Double = 0.0
        Dim esiva As Boolean = False


        ' Local connection object; inside this method it hides the field of the same name.
        Dim con As New Cls_Conexion
        ' si no hay mas compras a traer, o ninguna se pudo insertar y confirmar, se detiene


        While (cantidadcompras <> 0)
            Dim datacompras As String = ConectarrstrPrimeravezEmp("/apiConfiguracion.php?idempresa=" & NombreBase & "&id=19")

            Dim dsca As DataSet = jsonadataset(datacompras)
            ' An unparsable reply, including the API's SQL error text, ends the run.
            If dsca Is Nothing Then Exit While
            cantidadcompras = dsca.Tables.Count

            If cantidadcompras > 0 Then
                Dim insertadas As Integer = 0
                For Each row As DataRow In dsca.Tables(0).Rows()
                    ' Empty amounts become 0 through Val, then use a decimal point in the SQL
                    ' through the Replace calls below.
                    subtotal = Val(row("subconivabruto").ToString)
                    subtotalsiniva = Val(row("subsinivabruto").ToString)
                    descuento = Val(row("descuentoiva").ToString)
                    descuentosi = Val(row("descuentosiniva").ToString)
                    idreal = row("id").ToString

                    ' Text fields are quoted and escaped with ComillasSql. The iva value only has
                    ' commas replaced, while ice, verde, total, idproveedor and idtipodocumento
                    ' are inserted exactly as the API sent them.
                    strsql = "insert into compras (fecha,subtotal,subsiniva,iva,ice,impverde,descuento,descuentosiniva,total,idproveedor,idreal,serie,facturanum,autorizacion,caduca,comprobante,fechavencimiento) values ('" & ComillasSql(row("fecha").ToString) & "'," & subtotal.ToString.Replace(",", ".") & "," & subtotalsiniva.ToString.Replace(",", ".") & "," & row("iva").ToString.Replace(",", ".") & "," & row("ice").ToString & "," & row("verde").ToString & "," & descuento.ToString.Replace(",", ".") & "," & descuentosi.ToString.Replace(",", ".") & "," & row("total").ToString & "," & row("idproveedor").ToString & "," & idreal & ",'" & ComillasSql(row("serie").ToString) & "','" & ComillasSql(row("nodocumento").ToString) & "','" & ComillasSql(row("autorizacion").ToString) & "','" & ComillasSql(row("fechacaduca").ToString) & "'," & row("idtipodocumento").ToString & ",'" & ComillasSql(row("fechavencimiento").ToString) & "');"

                    If con.Retornaboolean(strsql) Then
                        insertadas += 1
                        miselect = "select max(id) as id from compras"

                        Dim tbl As DataSet = con.Dsacces(miselect, "retornaid")
                        If tbl.Tables(0).Rows.Count > 0 Then
                            For Each rowr As DataRow In tbl.Tables(0).Rows()
                                ' se obtiene el IDENTIFICADOR DE LA COMPRA
                                idreal = rowr("id").ToString
                                ' Every row of Tables(1) is written as a detail of this purchase.
                                ' If the reply has only one table, Tables(1) throws and the worker
                                ' run ends.
                                For Each rowed As DataRow In dsca.Tables(1).Rows()

                                    If rowed("iva").ToString = "t" Then
                                        esiva = True
                                    Else
                                        esiva = False

                                    End If
                                    ' Converts unit values to package values: price 0.50 with
                                    ' convertir 12 gives preciopaquete 6, and quantity 24 gives
                                    ' cantidad 2. An empty convertir is read as 0, and the Double
                                    ' division then yields Infinity or NaN rather than throwing.
                                    Dim preciounidad As Double = Val(rowed("preciounidad").ToString) * Val(rowed("convertir").ToString)
                                    Dim cantidad As Double = 0.0

                                    cantidad = Val(rowed("cantidad").ToString) / Val(rowed("convertir").ToString)


                                    strsql2 = "insert into detallecompras (idcompras,idproducto,cantidad,preciopaquete,coniva) values (" & idreal & "," & rowed("idformulado").ToString & "," & cantidad.ToString.Replace(",", ".") & "," & preciounidad.ToString.Replace(",", ".") & "," & esiva & ");"

                                    con.Retornaboolean(strsql2)
                                Next

                            Next
                            ' Enviar api compras
                            ConectarrstrPrimeravezEmp("/apiConfiguracion.php?idempresa=" & NombreBase & "&miid=" & idreal & "&idreal=" & row("id").ToString & "&id=" & 100019)
                        End If

                    End If
                Next
                ' A batch with no successful insert stops the loop, because unconfirmed purchases
                ' would be returned again unchanged.
                If insertadas = 0 Then Exit While
            End If

        End While

    End Sub

    ''' <summary>
    ''' Runs off the UI thread. The closing progress line is reported only if sincronizacompras
    ''' returns without an exception.
    ''' </summary>
    Private Sub BgCompras_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BgCompras.DoWork
        BgCompras.ReportProgress(EstadoSubida.a_Incio, "Inicia  la Sincronizacion de compras")

        sincronizacompras()
        BgCompras.ReportProgress(EstadoSubida.f_Fin, "Fin de la Sincronizacion de compras")
    End Sub
    ''' <summary>
    ''' Purchase progress goes to the download log, not the upload log.
    ''' </summary>
    Private Sub BgCompras_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BgCompras.ProgressChanged
        Dim A As String = Convert.ToString(e.UserState)
        agregarlineaBajada(A, e.ProgressPercentage)


    End Sub
    ''' <summary>
    ''' Switches the purchases indicator off and restarts the periodic timer after the run,
    ''' including after an exception.
    ''' </summary>
    Private Sub BgCompras_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgCompras.RunWorkerCompleted

        Semaforo(Semaforos.Compras, False)
        Timer2.Start()

    End Sub
#End Region


    ''' <summary>
    ''' Switching on makes an indicator dark green and visible. Switching off only turns it dark
    ''' gray and leaves it visible, so after MainWindow_Loaded hides them an indicator appears only
    ''' once it has been switched on.
    ''' </summary>
    Private Sub Semaforo(ByVal NumSemaforo As Semaforos, ByVal encendido As Boolean)
        Select Case NumSemaforo
            Case Semaforos.Api
                If encendido = True Then
                    SemApi.Foreground = Brushes.DarkGreen
                    Me.SemApi.Visibility = Windows.Visibility.Visible
                Else
                    SemApi.Foreground = Brushes.DarkGray


                End If
            Case Semaforos.Bajada
                If encendido = True Then
                    SemBaj.Foreground = Brushes.DarkGreen
                    Me.SemBaj.Visibility = Windows.Visibility.Visible
                Else
                    SemBaj.Foreground = Brushes.DarkGray


                End If
            Case Semaforos.Ping
                If encendido = True Then
                    SemPing.Foreground = Brushes.DarkGreen
                    Me.SemPing.Visibility = Windows.Visibility.Visible
                Else
                    SemPing.Foreground = Brushes.DarkGray


                End If
            Case Semaforos.Subida
                If encendido = True Then
                    SemSub.Foreground = Brushes.DarkGreen
                    Me.SemSub.Visibility = Windows.Visibility.Visible
                Else
                    SemSub.Foreground = Brushes.DarkGray


                End If


            Case Semaforos.Compras
                If encendido = True Then
                    SemCompras.Foreground = Brushes.DarkGreen
                    Me.SemCompras.Visibility = Windows.Visibility.Visible
                Else
                    SemCompras.Foreground = Brushes.DarkGray


                End If


        End Select


    End Sub


End Class
