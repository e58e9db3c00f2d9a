' All tests run in one class, so one at a time: Form1 reads and writes its files in the working folder.
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly m_folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly m_previous As String = Environment.CurrentDirectory

    Public Sub New()
        Directory.CreateDirectory(m_folder)
        Environment.CurrentDirectory = m_folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_previous
        Directory.Delete(m_folder, True)
    End Sub

    Private Shared Sub CallPrivate(ByVal form As Form1, ByVal name As String, ParamArray args() As Object)
        GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Sub

    <Fact>
    Public Sub BackupFileRoundTripKeepsEveryValueAtItsPlace()
        Dim matrix(1, 2) As Object
        For r As Integer = 0 To 1
            For c As Integer = 0 To 2
                matrix(r, c) = (r * 10 + c).ToString
            Next
        Next
        Dim vars As New Dictionary(Of String, Object) From {
            {"3.M1.N", "12.5"}, {"3.M1.V", New Object() {"a", "b", "c"}}, {"3.G.M2.X", matrix}}
        Dim timers As New Dictionary(Of String, Double) From {{"3.M1.T", 1.5}}
        Dim counters As New Dictionary(Of String, Integer) From {{"3.M1.C", 42}}

        Using form As New Form1
            CallPrivate(form, "StoreValuesToXml", vars, timers, counters)
            Dim vars2 As New Dictionary(Of String, Object)
            Dim timers2 As New Dictionary(Of String, Double)
            Dim counters2 As New Dictionary(Of String, Integer)
            form.ReadValuesFromXml(vars2, timers2, counters2)

            Assert.Equal(timers, timers2)
            Assert.Equal(counters, counters2)
            Assert.Equal(vars.Keys, vars2.Keys)
            Assert.Equal("12.5", vars2("3.M1.N"))
            Assert.Equal(New Object() {"a", "b", "c"}, vars2("3.M1.V"))
            Assert.Equal(matrix, vars2("3.G.M2.X"))
        End Using
    End Sub

End Class
