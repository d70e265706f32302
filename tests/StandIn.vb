Imports System.Reflection

''' <summary>
''' Starts the TIU stand-in on a pseudo-terminal of its own for one test, as stubs/tiu-standin.sh
''' does for a user, with its files in a fresh folder.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As String
    Public ReadOnly Dir As String
    Private ReadOnly m_socat As Process

    Public Sub New(ByVal options As String, Optional ByVal engineMemory() As Byte = Nothing)
        ' The "N" format gives 32 hex digits with no hyphens, so each instance gets a folder of
        ' its own.
        Dir = Path.Combine(Path.GetTempPath(), "tiu-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Port = Path.Combine(Dir, "tty")
        If engineMemory IsNot Nothing Then File.WriteAllBytes(Path.Combine(Dir, "engine.bin"), engineMemory)
        Dim standIn As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TIUStandIn.exe")
        m_socat = Process.Start(New ProcessStartInfo("socat", "PTY,link=" & Port & ",raw,echo=0 ""EXEC:mono " & standIn & " --dir " & Dir & " " & options.Replace(",", "\,") & """") With {.UseShellExecute = False, .RedirectStandardError = True})
        Dim line As String = ""
        Do Until line = "TIU: ready"
            line = m_socat.StandardError.ReadLine()
            If line Is Nothing Then Throw New InvalidOperationException("The TIU stand-in did not start")
        Loop
    End Sub

    Public Function ReadFile(ByVal name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(Dir, name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the socat process is stopped. Dir and its files are left in place.
        If Not m_socat.HasExited Then m_socat.Kill()
    End Sub

End Class

''' <summary>
''' Reaches the forms' private members as the program's own handlers do.
''' </summary>
Public Module Privates

    Public Function GetField(ByVal target As Object, ByVal name As String) As Object
        ' The field must be an instance field declared on the object's own runtime type. Otherwise
        ' GetField returns Nothing and the call throws.
        Return target.GetType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    Public Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(target, value)
    End Sub

    ''' <summary>
    ''' Runs the form's timer ticks, one state each, until it reaches the state.
    ''' </summary>
    Public Sub TickUntil(ByVal form As Form, ByVal state As Object)
        ' The loop is capped at 50000 ticks. If the state is never reached, Assert.Equal fails and
        ' reports both the expected and the actual state.
        For n As Integer = 1 To 50000
            ' Equals compares the boxed enum values.
            If GetField(form, "m_PresentState").Equals(state) Then Exit Sub
            Tick(form)
        Next n
        Assert.Equal(state, GetField(form, "m_PresentState"))
    End Sub

    Public Sub Tick(ByVal form As Form)
        ' Calls the handler directly with the form as sender and empty event args, so no timer has
        ' to run.
        form.GetType.GetMethod("tmrStateMachine_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Closes the form the way it closes itself when it is done, without the confirmation.
    ''' </summary>
    Public Sub CloseDone(ByVal form As Form)
        Dim state As FieldInfo = form.GetType.GetField("m_PresentState", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The name is parsed into the field's own enum type, so this works for any form whose
        ' state enum has a CANCEL_STATE member. The state is set before Close, so the closing path
        ' already sees it.
        state.SetValue(form, [Enum].Parse(state.FieldType, "CANCEL_STATE"))
        form.Close()
    End Sub

    Public ReadOnly Entries As New Dictionary(Of String, String) From {
        {"txtCustomerName", "Ann Walker"}, {"txtAddress1", "1 Main St"}, {"txtAddress2", "Unit 2"},
        {"txtCity", "Springfield"}, {"txtState", "IL"}, {"txtZip", "62701"}, {"txtEmail", "ann@example.com"},
        {"txtPhoneNumber", "2175550123"}, {"txtEngineCabNumber", "4014"}, {"txtEngineRoadName", "Union Pacific"},
        {"txtEngineName", "Big Boy"}, {"txtMELMEZAProductNumber", "1234567"}, {"txtPCBRevData", "R3"},
        {"txtSoundFilename", "bigboy.snd"}, {"txtDSPFilename", "dsp.bin"}}

    Public Sub EnterData(ByVal form As Form)
        For Each entry As KeyValuePair(Of String, String) In Entries
            Control(form, entry.Key).Text = entry.Value
        Next entry
    End Sub

    Public Function Control(ByVal form As Form, ByVal name As String) As Control
        ' The search includes nested containers and takes the first match. If nothing matches,
        ' indexing the empty array throws.
        Return form.Controls.Find(name, True)(0)
    End Function

    Public Function HexToBytes(ByVal chars() As Byte, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        For n As Integer = 0 To count - 1
            ' Each output byte comes from two ASCII hex characters, so chars must hold at least 2
            ' * count bytes. For example, "1F" becomes 31.
            data(n) = Convert.ToByte(System.Text.Encoding.ASCII.GetString(chars, n * 2, 2), 16)
        Next n
        Return data
    End Function

End Module
