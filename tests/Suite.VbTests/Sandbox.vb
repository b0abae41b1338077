Imports System.Diagnostics

''' <summary>A stand-in machine for one test: a sandbox folder that stubs/start runs the suite's programs in.</summary>
Public NotInheritable Class Sandbox
    Implements IDisposable

    ''' <summary>
    ''' Root is found once per process by walking up from the base directory to the first folder
    ''' that holds Suite.sln. If no such folder exists, Root is Nothing.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' The GUID in "N" form is 32 hex digits with no dashes, so each instance gets its own folder
    ''' and tests never share files.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "suite-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Default Public ReadOnly Property Item(relative As String) As String
        Get
            Return Path.Combine(Dir, relative)
        End Get
    End Property

    ''' <summary>Runs a program of bin/ through the start script; returns its exit code, its output in output.</summary>
    Public Function Run(ByRef output As String, program As String, ParamArray args As String()) As Integer
        Dim p As Process = Start(program, args)
        ' Reading all of standard output before WaitForExit keeps the child from blocking on a
        ' full pipe while this side waits for it to exit.
        output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return p.ExitCode
    End Function

    Public Function Start(program As String, ParamArray args As String()) As Process
        Dim psi As New ProcessStartInfo("bash") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        ' The bash arguments are the start script, the program and then each argument, each
        ' wrapped by Quote so that spaces and quotes reach the script unchanged.
        psi.Arguments = String.Join(" ", Array.ConvertAll(New String() {Path.Combine(Root, "stubs", "start"), program}.Concat(args).ToArray(), AddressOf Quote))
        ' The start script learns the sandbox folder only through this variable.
        psi.EnvironmentVariables("SANDBOX") = Dir
        Return Process.Start(psi)
    End Function

    ''' <summary>Seeds the sandbox's registry from the text of a .reg file.</summary>
    Public Sub Import(regText As String)
        Dim output As String = Nothing
        ' A non-zero exit from the import throws, with the captured output as the message.
        If Run(output, Path.Combine(Root, "bin", "reg.exe"), "import", Write("seed.reg", regText)) <> 0 Then Throw New Exception(output)
    End Sub

    ''' <summary>Waits up to the given seconds for a condition.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        ' The condition is checked before the deadline, so a condition that already holds returns
        ' True at once. Otherwise it is polled every 200 ms.
        Do Until condition()
            If Now > deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    Public Function Write(relative As String, text As String) As String
        Dim file As String = Item(relative)
        ' Missing parent folders are created first, so a relative path such as "lang/x.xml" works
        ' in a new sandbox.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    Public ReadOnly Property Calls As String
        Get
            ' When calls.log is absent, the result is empty, which is what a run that recorded no
            ' calls expects.
            Return If(IO.File.Exists(Item("calls.log")), IO.File.ReadAllText(Item("calls.log")), "")
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only IOException is swallowed, so a file still held open does not fail the test. Other
        ' exceptions propagate.
        Try
            Directory.Delete(Dir, True)
        Catch ex As IOException
        End Try
    End Sub

    Private Shared Function Quote(a As String) As String
        ' Each embedded quote is closed, escaped and reopened, so it's becomes 'it'\''s'.
        Return "'" & a.Replace("'", "'\''") & "'"
    End Function

    Private Shared Function FindRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do While d IsNot Nothing AndAlso Not IO.File.Exists(Path.Combine(d, "Suite.sln"))
            ' Trimming the trailing slash makes GetDirectoryName move up a level. "/a/b/" would
            ' otherwise give "/a/b" back.
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function
End Class
