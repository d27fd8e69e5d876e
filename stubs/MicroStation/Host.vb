' Stand-in for the MicroStation program itself (the start): it lays out the install root, loads the
' add-in from <root>\apps\uStnQCInspector\uStnQCInspector.dll and creates it as MicroStation does,
' opens the design file named on its command line, runs the key-ins that follow it, and shows a
' key-in window (Enter runs a key-in). Closing the window closes the design file and ends the host.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Application = Bentley.Interop.MicroStationDGN.Application

Public Module Host
    Private ReadOnly Handlers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private AddInAssembly As Reflection.Assembly

    <Runtime.InteropServices.DllImport("libdl.so.2")>
    Private Function dlopen(fileName As String, flags As Integer) As IntPtr
    End Function

    <STAThread>
    Public Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: mono MicroStation.exe DESIGN-FILE [KEY-IN ...]")
            Return 2
        End If
        ' The add-in finds its data from its lower-cased location, so the root's path must be lower case.
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim root As String = If(here = here.ToLower(), here, LayOut(here, Path.Combine(Path.GetTempPath(), "ustnroot")))
        Start(root)
        Application.Current.OpenDesignFile(args(0))
        For Each keyin In args.Skip(1)
            RunKeyin(keyin, "command line")
        Next
        Dim window As New Form With {.Text = "Key-in", .Width = 600, .Height = 70}
        Dim box As New TextBox With {.Dock = DockStyle.Fill}
        AddHandler box.KeyDown, Sub(sender, e)
                                    If e.KeyCode = Keys.Enter Then
                                        RunKeyin(box.Text, "keyin window")
                                        box.Clear()
                                    End If
                                End Sub
        AddHandler window.FormClosed, Sub() Finish()
        window.Controls.Add(box)
        System.Windows.Forms.Application.Run(window)
        Return 0
    End Function

    ''' <summary>Copies the built apps and standardsData folders into root.</summary>
    Public Function LayOut(buildDir As String, root As String) As String
        For Each part In {"apps", "standardsData"}
            For Each file In Directory.GetFiles(Path.Combine(buildDir, part), "*", SearchOption.AllDirectories)
                Dim target As String = root & file.Substring(buildDir.Length)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                System.IO.File.Copy(file, target, True)
            Next
        Next
        Return root
    End Function

    ''' <summary>Creates the application, loads the add-in from root, reads its key-in table and runs it.</summary>
    Public Function Start(root As String) As Bentley.MicroStation.AddIn
        Application.Current = New Application
        ' Mono takes an assembly's folder to end at its last "/", so the add-in's own folder is given
        ' for what it loads: its assemblies, and libuser32.so, which Mono then finds by its name.
        Dim folder As String = root & "/apps/uStnQCInspector/"
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim file As String = folder & New Reflection.AssemblyName(e.Name).Name & ".dll"
                Return If(System.IO.File.Exists(file), Reflection.Assembly.LoadFrom(file), Nothing)
            End Function
        dlopen(folder & "libuser32.so", 2 Or &H100)
        AddInAssembly = Reflection.Assembly.LoadFrom(root & "\apps\uStnQCInspector\uStnQCInspector.dll")
        For Each type In AddInAssembly.GetTypes()
            Dim attribute = CType(System.Attribute.GetCustomAttribute(type, GetType(Bentley.MicroStation.AddInAttribute)), Bentley.MicroStation.AddInAttribute)
            If attribute IsNot Nothing Then
                ReadKeyinTree(XDocument.Load(AddInAssembly.GetManifestResourceStream(attribute.KeyinTree)).Root)
                Dim addIn = CType(Activator.CreateInstance(type, IntPtr.Zero), Bentley.MicroStation.AddIn)
                Console.WriteLine("Loaded add-in " & attribute.MdlTaskID)
                addIn.Start(New String() {})
                Return addIn
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>A handler counts when each word of its key-in is a keyword of the table the word before names.</summary>
    Private Sub ReadKeyinTree(tree As XElement)
        Dim ns As XNamespace = tree.Name.Namespace
        For Each handler In tree.Descendants(ns + "KeyinHandler")
            Dim table As XElement = tree.Element(ns + "RootKeyinTable")
            Dim known As Boolean = False
            For Each word In handler.@Keyin.Split(" "c)
                Dim keyword = table?.Elements(ns + "Keyword").FirstOrDefault(Function(k) String.Equals(k.@CommandWord, word, StringComparison.OrdinalIgnoreCase))
                known = keyword IsNot Nothing
                If Not known Then Exit For
                table = tree.Descendants(ns + "KeyinTable").FirstOrDefault(Function(t) t.@ID = keyword.@SubtableRef)
            Next
            If known Then Handlers(handler.@Keyin) = handler.@Function
        Next
    End Sub

    ''' <summary>Runs the longest key-in that starts the line, passing it the rest of the line.</summary>
    Public Sub RunKeyin(line As String, source As String)
        Dim words = line.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
        For count = words.Length To 1 Step -1
            Dim handler As String = Nothing
            If Handlers.TryGetValue(String.Join(" ", words.Take(count)), handler) Then
                Application.Current.Tcb("current_command") = line
                Application.Current.Tcb("command_class") = handler
                Application.Current.Tcb("command_source") = source
                Dim dot As Integer = handler.LastIndexOf("."c)
                Dim method = AddInAssembly.GetType(handler.Substring(0, dot)).GetMethod(handler.Substring(dot + 1), {GetType(String)})
                Try
                    method.Invoke(Nothing, New Object() {String.Join(" ", words.Skip(count))})
                Catch ex As Reflection.TargetInvocationException
                    Console.WriteLine("Key-in " & line & " failed: " & ex.InnerException.ToString())
                End Try
                Return
            End If
        Next
        Console.WriteLine("Unknown key-in: " & line)
    End Sub

    ''' <summary>Closes the design file (the add-ins see BeforeClose) and unloads the add-ins.</summary>
    Public Sub Finish()
        Application.Current.CloseActive()
        For Each addIn In Bentley.MicroStation.AddIn.Loaded
            addIn.Unload()
        Next
    End Sub
End Module
