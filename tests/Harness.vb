Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Xunit

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the main window as the program does, on a thread of its own with a message loop, and
''' lets a test act on it, wait for it and answer its message boxes. The bridge stand-in keeps
''' the servo's flash in a folder of the tests' own.
''' </summary>
Public Module Harness
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ST32Update.Tests." & Process.GetCurrentProcess().Id)).FullName
    Public ReadOnly FlashFile As String = Path.Combine(Folder, "flash.bin")
    Private _form As frmD840x_Update

    ''' <summary>The main window, opened on first use and never closed (FormClosed ends the process).</summary>
    Public ReadOnly Property Main As frmD840x_Update
        Get
            If _form Is Nothing Then
                Environment.SetEnvironmentVariable("SIUSBXP_FLASH", FlashFile)
                Dim shown As New ManualResetEvent(False)
                Dim failure As Exception = Nothing
                Dim t As New Thread(Sub()
                                        Try
                                            _form = New frmD840x_Update()
                                            AddHandler _form.Shown, Sub() shown.Set()
                                            Application.Run(_form)
                                        Catch ex As Exception
                                            failure = ex
                                            shown.Set()
                                        End Try
                                    End Sub)
                t.IsBackground = True
                t.Start()
                Assert.True(shown.WaitOne(30000) AndAlso failure Is Nothing, "the main window did not open: " & failure?.ToString())
                WaitFor("the timer calibration", Function() _form.text_result.Text.StartsWith("OK, Ready."))
            End If
            Return _form
        End Get
    End Property

    ''' <summary>Runs f on the window's thread and returns its result.</summary>
    Public Function Ui(Of T)(f As Func(Of T)) As T
        Dim r = Main.BeginInvoke(f)
        Assert.True(r.AsyncWaitHandle.WaitOne(60000), "the window's thread did not answer")
        Return CType(Main.EndInvoke(r), T)
    End Function

    Public Sub Ui(a As Action)
        Ui(Function()
               a()
               Return True
           End Function)
    End Sub

    ''' <summary>
    ''' Waits until the button can be clicked, then starts the click without waiting for its
    ''' handler, which may run a long loop.
    ''' </summary>
    Public Sub Click(b As Button)
        WaitFor(b.Text, Function() b.CanSelect)
        Main.BeginInvoke(New Action(AddressOf b.PerformClick))
    End Sub

    Public Sub WaitFor(what As String, cond As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim t0 = Date.Now
        While Not Ui(cond)
            Assert.True((Date.Now - t0).TotalSeconds < seconds, "timed out waiting for " & what)
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>Waits for a message box, presses the button with the given text and returns the message.</summary>
    Public Function Answer(Optional button As String = "OK") As String
        Dim text As String = Nothing
        WaitFor("a message box", Function()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         Dim fi = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                         If fi IsNot Nothing Then
                                             text = CStr(fi.GetValue(f))
                                             f.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = button).PerformClick()
                                             Return True
                                         End If
                                     Next
                                     Return False
                                 End Function)
        Return text
    End Function

    ''' <summary>A private field of the main window, read on its thread, or of another form.</summary>
    Public Function Field(name As String, Optional form As frmD840x_Update = Nothing) As Object
        Dim fi = GetType(frmD840x_Update).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
        If form IsNot Nothing Then Return fi.GetValue(form)
        Return Ui(Function() fi.GetValue(Main))
    End Function

    ''' <summary>A file in the layout open_file_xhy reads: id, "Y", length, info, image, check bytes.</summary>
    Public Function MakeXhy(image() As Byte, info() As Byte, Optional id As String = Nothing) As Byte()
        If id Is Nothing Then id = CStr(GetType(frmD840x_Update).GetField("s_file_id", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)).Substring(0, 8)
        Dim D As New List(Of Byte)(Text.Encoding.ASCII.GetBytes(id))
        D.Add(Asc("Y"))
        D.AddRange(BitConverter.GetBytes(image.Length))
        D.AddRange(info)
        D.AddRange(image)
        Dim c As New clsChecksum
        c.Calc(D.ToArray())
        D.AddRange({c.x_add, c.x_xor1, c.x_xor2})
        Return D.ToArray()
    End Function

    ''' <summary>Bytes as the window shows them: Hex2, joined by spaces.</summary>
    Public Function HexText(b As IEnumerable(Of Byte)) As String
        Return String.Join(" ", b.Select(Function(x) Hex2(x)))
    End Function

    Public Function Pattern(n As Integer, seed As Integer) As Byte()
        Return Enumerable.Range(0, n).Select(Function(i) CByte((i * 7 + seed) Mod 251)).ToArray()
    End Function

    ''' <summary>Hands the bytes of a file to open_file_xhy, as Load Bin does, and returns its message.</summary>
    Public Function Load(D() As Byte) As String
        Main.BeginInvoke(New Action(Sub() Main.open_file_xhy(D)))
        Return Answer()
    End Function

    ''' <summary>Loads an image whose info is its first 16 bytes.</summary>
    Public Sub LoadImage(image() As Byte)
        Assert.Equal("Load OK", Load(MakeXhy(image, image.Take(16).ToArray())))
    End Sub

    Public Function Filled(b As Byte) As Byte()
        Return Enumerable.Repeat(b, 65536).ToArray()
    End Function

    ''' <summary>The servo's flash as the bridge stand-in keeps it, all FF while there is no file.</summary>
    Public Property Flash As Byte()
        Get
            Return If(File.Exists(FlashFile), File.ReadAllBytes(FlashFile), Filled(&HFF))
        End Get
        Set(value As Byte())
            File.WriteAllBytes(FlashFile, value)
        End Set
    End Property
End Module
