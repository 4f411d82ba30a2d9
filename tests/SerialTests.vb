' Exercises the serial connection class and the two push-button port classes over a new
' pseudo-terminal pair for each test. The class under test opens one end, _A, while the test reads
' and writes the other end, _B, with a plain SerialPort. Data and events arrive on other threads,
' so the tests wait with Attendre, and counters bumped from handlers use Interlocked. Button tests
' drive line changes through ChangementLigne, which sets SYVIVEX_SERIAL_LIGNES to the lines
' reported high and then reaches the port's pin-change path by reflection.
Imports System.IO.Ports

''' <summary>
''' Serial jobs on a null-modem pair of pseudo-terminals made by socat; the modem-line stand-in
''' (stubs/serialpty.c) is preloaded into the test host by the README's test command.
''' </summary>
Public Class SerialTests
    Implements IDisposable

    ''' <summary>
    ''' The socat process that owns the pty pair; it lives as long as the test-class instance, which
    ''' xUnit creates once per test.
    ''' </summary>
    Private ReadOnly _Socat As Process
    Private ReadOnly _A As String
    Private ReadOnly _B As String

    Public Sub New()
        Dim Dossier As String = DossierTemporaire()
        _A = Path.Combine(Dossier, "ttyA")
        _B = Path.Combine(Dossier, "ttyB")
        ' socat links each pty under the temporary folder, and raw with echo=0 passes bytes
        ' unchanged and echoes nothing back.
        _Socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & _A & " pty,raw,echo=0,link=" & _B) With {.UseShellExecute = False})
        ' The links appear only after socat has started, so the constructor waits for both before
        ' any test opens them.
        Assert.True(Attendre(Function() File.Exists(_A) AndAlso File.Exists(_B)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Socat.Kill()
        ' WaitForExit follows Kill so that the process is gone before the next test makes a new
        ' pair.
        _Socat.WaitForExit()
    End Sub

    Private Function OuvrirB() As SerialPort
        ' A 5-second read timeout bounds each ReadByte if the expected bytes never arrive.
        Dim B As New SerialPort(_B, 9600) With {.ReadTimeout = 5000}
        B.Open()
        Return B
    End Function

    <Fact>
    Public Sub SerialPortSendsReceivesTrimsAndCloses()
        Dim Port As New Connexion.SerialPort
        Dim Changements As Integer = 0, Receptions As Integer = 0
        AddHandler Port.ConnexionChange, Sub() Changements += 1
        AddHandler Port.DonneesRecues, Sub() Threading.Interlocked.Increment(Receptions)
        Using B As SerialPort = OuvrirB()
            Port.OuvrirConnexion(_A, 115200)
            Assert.True(Port.Connecte)
            Assert.Equal(115200, Port.BaudRate)
            ' Opening raises ConnexionChange exactly once.
            Assert.Equal(1, Changements)

            B.Write(New Byte() {1, 2, 3, 4, 5}, 0, 5)
            ' The wait checks both that an event came and that all 5 bytes are already in the
            ' buffer.
            Assert.True(Attendre(Function() Receptions > 0 AndAlso Port.ObtenirBuffer().Length = 5))
            ' SupprimerBuffer(2) drops the two oldest bytes, leaving 3, 4, 5.
            Port.SupprimerBuffer(2)
            Assert.Equal(New Byte() {3, 4, 5}, Port.ObtenirBuffer())

            Port.EnvoyerDonnees("é!")
            ' é goes out as the single byte &HE9, so text is sent one byte per character, not as
            ' UTF-8, which would send two bytes.
            Assert.Equal(&HE9, B.ReadByte())
            Assert.Equal(AscW("!"c), B.ReadByte())

            Port.FermerConnexion()
            Assert.False(Port.Connecte)
            Assert.Equal(2, Changements)
            ' Closing raises a second change and empties the buffer.
            Assert.Empty(Port.ObtenirBuffer())
        End Using
        Port.Dispose()
    End Sub

    <Fact>
    Public Sub BufferKeepsTheNewestBytesAboveItsFloor()
        Dim Port As New Connexion.SerialPort With {.TailleBuffer = 100, .TailleBufferLecture = 10}
        ' Sizes below the floors are raised, so 100 becomes 8192 and 10 becomes 1024, while 9000
        ' is kept as set.
        Assert.Equal(8192, Port.TailleBuffer)
        Assert.Equal(1024, Port.TailleBufferLecture)
        Port.TailleBuffer = 9000
        Assert.Equal(9000, Port.TailleBuffer)
        Port.TailleBuffer = 100
        ' 9000 bytes is more than the 8192 the buffer is set back to; i Mod 251 varies the values
        ' so that the kept slice is checked by content and not only by length.
        Dim Donnees As Byte() = Enumerable.Range(0, 9000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Using B As SerialPort = OuvrirB()
            Port.OuvrirConnexion(_A, 9600)
            B.Write(Donnees, 0, Donnees.Length)
            Assert.True(Attendre(Function() Port.ObtenirBuffer().Length = 8192 AndAlso Port.ObtenirBuffer().Last() = Donnees.Last()))
            ' Only the newest 8192 bytes remain, so the first 9000 − 8192 = 808 are dropped.
            Assert.Equal(Donnees.Skip(9000 - 8192), Port.ObtenirBuffer())
            Port.FermerConnexion()
        End Using
        Port.Dispose()

        Dim Noms As String() = SerialPort.GetPortNames()
        Array.Sort(Noms, StringComparer.CurrentCulture)
        ' PortsDisponibles(False) returns the system port names sorted by the current culture.
        Assert.Equal(Noms, Connexion.SerialPort.PortsDisponibles(False))
    End Sub

    <Fact>
    Public Sub PushButtonsOpenInEachModeAndClose()
        ' Both button classes derive from SerialPort, so one loop checks them through the base
        ' type. Each declares its own ConnexionChange, OuvrirConnexion and EnumMode, hence the two
        ' branches.
        For Each Bouton As SerialPort In {New Controles.SerialPortButton(), CType(New Controles.BoutonPoussoirRS232(), SerialPort)}
            Dim Changements As Integer = 0
            Dim Ouvrir As Action(Of Integer)
            If TypeOf Bouton Is Controles.SerialPortButton Then
                Dim Spb = DirectCast(Bouton, Controles.SerialPortButton)
                AddHandler Spb.ConnexionChange, Sub() Changements += 1
                Ouvrir = Sub(Mode) Spb.OuvrirConnexion(_A, CType(Mode, Controles.SerialPortButton.EnumMode))
            Else
                Dim Bpr = DirectCast(Bouton, Controles.BoutonPoussoirRS232)
                AddHandler Bpr.ConnexionChange, Sub() Changements += 1
                Ouvrir = Sub(Mode) Bpr.OuvrirConnexion(_A, CType(Mode, Controles.BoutonPoussoirRS232.EnumMode))
            End If
            ' Modes DTR_DSR, RTS_CTS and DTR_RTS_CTS: the lines each one drives.
            For Each Attendu In {New With {.Mode = 0, .Dtr = True, .Rts = False}, New With {.Mode = 1, .Dtr = False, .Rts = True}, New With {.Mode = 2, .Dtr = True, .Rts = True}}
                ' Modes 0, 1 and 2 are cast to each class's EnumMode, so both enums must keep
                ' DTR_DSR, RTS_CTS and DTR_RTS_CTS in that order.
                Ouvrir(Attendu.Mode)
                Assert.True(Bouton.IsOpen)
                Assert.Equal(Attendu.Dtr, Bouton.DtrEnable)
                Assert.Equal(Attendu.Rts, Bouton.RtsEnable)
                ' DSR reads high in every mode here, whichever lines are driven.
                Assert.True(Bouton.DsrHolding)
            Next
            ' Each open after the first closes the port first: 3 opens and 2 closes so far.
            Assert.Equal(5, Changements)
            ' FermerConnexion is called by name because the two classes share no type that
            ' declares it.
            CallByName(Bouton, "FermerConnexion", CallType.Method)
            Assert.False(Bouton.IsOpen)
            Assert.Equal(6, Changements)
            CallByName(Bouton, "FermerConnexion", CallType.Method)
            ' A second close on a port that is already closed raises no change.
            Assert.Equal(6, Changements)
            Bouton.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Mono raises no PinChanged from a pty, so the test raises it as Mono's serial port does
    ''' (its internal OnDataReceived), with the device's lines set through the stand-in.
    ''' </summary>
    Private Shared Sub ChangementLigne(Port As SerialPort, Lignes As String, Changement As SerialPinChange)
        Environment.SetEnvironmentVariable("SYVIVEX_SERIAL_LIGNES", Lignes)
        ' SerialPinChangedEventArgs has no public constructor, so it is built through its
        ' non-public one, taking the change kind.
        Dim Args = Activator.CreateInstance(GetType(SerialPinChangedEventArgs), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {Changement}, Nothing)
        ' The OnDataReceived overload that takes SerialPinChangedEventArgs is picked by its
        ' parameter type.
        GetType(SerialPort).GetMethod("OnDataReceived", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {GetType(SerialPinChangedEventArgs)}, Nothing).Invoke(Port, {Args})
    End Sub

    <Fact>
    Public Sub PushButtonPressAndReleaseWithDebounce()
        Dim Bouton As New Controles.SerialPortButton
        Dim Evenements As New List(Of String)
        AddHandler Bouton.BoutonAppuye, Sub() Evenements.Add("appuyé")
        AddHandler Bouton.BoutonRelache, Sub() Evenements.Add("relâché")
        Try
            Bouton.OuvrirConnexion(_A, Controles.SerialPortButton.EnumMode.DTR_DSR)
            ' In DTR_DSR mode, DSR going high is the press, and the CTS change that follows adds
            ' no event.
            ChangementLigne(Bouton, "DSR", SerialPinChange.DsrChanged)
            ChangementLigne(Bouton, "aucune", SerialPinChange.CtsChanged)
            ' Within 30 ms of the press, the release is a bounce and is dropped.
            ChangementLigne(Bouton, "aucune", SerialPinChange.DsrChanged)
            Assert.Equal({"appuyé"}, Evenements)
            ' 40 ms is past the 30 ms bounce window, so this release is kept.
            Threading.Thread.Sleep(40)
            ChangementLigne(Bouton, "aucune", SerialPinChange.DsrChanged)
            Assert.Equal({"appuyé", "relâché"}, Evenements)

            Dim Rs232 As New Controles.BoutonPoussoirRS232
            AddHandler Rs232.BoutonAppuye, Sub() Evenements.Add("cts")
            Rs232.OuvrirConnexion(_A, Controles.BoutonPoussoirRS232.EnumMode.DTR_RTS_CTS)
            ChangementLigne(Rs232, "DSR", SerialPinChange.DsrChanged)
            ' In DTR_RTS_CTS mode, a CTS change with CTS high reports a press.
            ChangementLigne(Rs232, "CTS", SerialPinChange.CtsChanged)
            Assert.Equal("cts", Evenements.Last())
            Rs232.FermerConnexion()
        Finally
            ' The variable is cleared so that later tests read no forced line state.
            Environment.SetEnvironmentVariable("SYVIVEX_SERIAL_LIGNES", Nothing)
            Bouton.FermerConnexion()
        End Try
    End Sub

End Class
