' All tests run in one class, so one at a time: Form1 reads and writes its files in the working folder.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path and makes it the working
    ''' folder, so Albatros32.xml and GlobVarBackup.xml from one test never reach another.
    ''' </summary>
    Private ReadOnly m_folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Read when the instance is created, before the constructor changes the working folder, so
    ''' Dispose can put it back.
    ''' </summary>
    Private ReadOnly m_previous As String = Environment.CurrentDirectory

    ''' <summary>
    ''' xUnit builds a new instance for every Fact, so each test starts in an empty folder.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(m_folder)
        Environment.CurrentDirectory = m_folder
    End Sub

    ''' <summary>
    ''' The working folder is moved back before the delete, because Windows will not delete a
    ''' process's current directory.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_previous
        Directory.Delete(m_folder, True)
    End Sub

    ' The server's database: device 3 is connected, device 4 is not, and 3.G1.M2.Big (5 rows of 256 bytes) is
    ' too large to back up.
    Private Const OldTimer As String = "<variable name='Old' type='6'><column>C</column><row><value>1</value></row></variable>"
    ''' <summary>
    ''' Variable keys are built as "address.group.module.name" with the empty group skipped, so
    ''' device 3 gives "3.M1.T" and "3.G1.M2.X".
    ''' </summary>
    Private Const Database As String =
        "<configuration><device address='3' connected='true'><group name=''><module name='M1'>" & OldTimer &
        "<variable name='T' type='6'><column>C</column><row><value>2.5</value></row></variable>" &
        "<variable name='C' type='7'><column>A</column><row><value>42</value></row></variable>" &
        "<variable name='N' type='33'><column>C</column><row><value>12.75</value></row></variable>" &
        "<variable name='S' type='33'><column>D</column><row><value>hello</value></row></variable>" &
        "</module></group><group name='G1'><module name='M2'>" &
        "<variable name='V' type='35'><column>A</column><row><value>1</value></row><row><value>2</value></row></variable>" &
        "<variable name='X' type='38'><column>C</column><column>D</column>" &
        "<row><value>1.5</value><value>one</value></row><row><value>2.5</value><value>two</value></row></variable>" &
        "<variable name='Big' type='35'><column>D</column><row><value>a</value></row><row><value>b</value></row>" &
        "<row><value>c</value></row><row><value>d</value></row><row><value>e</value></row></variable>" &
        "</module></group></device><device address='4' connected='false'><group name=''><module name='M1'>" &
        "<variable name='T' type='6'><column>C</column><row><value>9</value></row></variable>" &
        "</module></group></device></configuration>"

    ''' <summary>
    ''' GetMethod returns Nothing for a misspelt name, so Invoke then throws. An exception raised
    ''' inside the method arrives wrapped in a TargetInvocationException.
    ''' </summary>
    Private Shared Sub CallPrivate(ByVal form As Form1, ByVal name As String, ParamArray args() As Object)
        GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Sub

    <Fact>
    Public Sub BackupFileRoundTripKeepsEveryValueAtItsPlace()
        ' A 2 x 3 matrix holding "r*10+c" as text, so cell (1, 2) holds "12" and each cell is
        ' distinct.
        Dim matrix(1, 2) As Object
        For r As Integer = 0 To 1
            For c As Integer = 0 To 2
                matrix(r, c) = (r * 10 + c).ToString
            Next
        Next
        ' No Albatros32.xml is written here, so the round trip goes only through
        ' GlobVarBackup.xml. The empty scalar and the empty vector element check that empty text
        ' survives.
        Dim vars As New Dictionary(Of String, Object) From {
            {"3.M1.N", "12.5"}, {"3.M1.S", ""}, {"3.M1.V", New Object() {"a", "", "c"}}, {"3.G.M2.X", matrix}}
        Dim timers As New Dictionary(Of String, Double) From {{"3.M1.T", 1.5}}
        Dim counters As New Dictionary(Of String, Integer) From {{"3.M1.C", 42}}

        Using form As New Form1
            ' StoreValuesToXml writes the three dictionaries to the backup file, and
            ' ReadValuesFromXml fills the fresh ones from it.
            CallPrivate(form, "StoreValuesToXml", vars, timers, counters)
            Dim vars2 As New Dictionary(Of String, Object)
            Dim timers2 As New Dictionary(Of String, Double)
            Dim counters2 As New Dictionary(Of String, Integer)
            form.ReadValuesFromXml(vars2, timers2, counters2)

            Assert.Equal(timers, timers2)
            Assert.Equal(counters, counters2)
            ' Assert.Equal compares the key sequences in order, so reading back must keep the
            ' order in which entries were stored.
            Assert.Equal(vars.Keys, vars2.Keys)
            Assert.Equal("12.5", vars2("3.M1.N"))
            Assert.Equal("", vars2("3.M1.S"))
            Assert.Equal(New Object() {"a", "", "c"}, vars2("3.M1.V"))
            ' Passes only if the read-back value is still a two-dimensional array with the same
            ' bounds.
            Assert.Equal(matrix, vars2("3.G.M2.X"))
        End Using
    End Sub

    <Fact>
    Public Sub BackupSavesTheSmallValuesOfConnectedDevices()
        File.WriteAllText("Albatros32.xml", Database)
        Using form As New Form1
            Dim vars As New Dictionary(Of String, Object)
            Dim timers As New Dictionary(Of String, Double)
            Dim counters As New Dictionary(Of String, Integer)
            ' Device 4 is not connected, so none of its entries are expected. Big is also left
            ' out.
            Assert.True(form.ReadAllNonVolatile(vars, timers, counters))
            CallPrivate(form, "StoreValuesToXml", vars, timers, counters)

            Dim saved As New XmlDocument
            saved.Load("GlobVarBackup.xml")
            Dim names As New List(Of String)
            For Each name As XmlAttribute In saved.SelectNodes("//@name")
                names.Add(name.Value)
            Next
            ' Names come from "//@name" in document order, so this fixes the backup's order to the
            ' order of the variables in Albatros32.xml.
            Assert.Equal({"3.M1.Old", "3.M1.T", "3.M1.C", "3.M1.N", "3.M1.S", "3.G1.M2.V", "3.G1.M2.X"}, names)
            Assert.Equal("2.5", saved.SelectSingleNode("//timer[@name='3.M1.T']").InnerText)
            Assert.Equal("42", saved.SelectSingleNode("//counter[@name='3.M1.C']").InnerText)
            Assert.Equal("hello", saved.SelectSingleNode("//var[@name='3.M1.S']").InnerText)
            ' Indices in the backup are 1-based: idx 2 is V's second row, and r=2, c=2 is X's
            ' "two".
            Assert.Equal("2", saved.SelectSingleNode("//vector/value[@idx='2']").InnerText)
            Assert.Equal("two", saved.SelectSingleNode("//matrix/value[@r='2'][@c='2']").InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub RestoreWritesTheSavedValuesBackAndSkipsUnknownNames()
        File.WriteAllText("Albatros32.xml", Database)
        Using form As New Form1
            ' Without a backup file, Restore shows a message (closed here when it opens) and writes nothing.
            Dim closed As Integer = 0
            ' The timer ticks on the UI thread inside the modal loop of whatever Restore opens,
            ' and closes every open form. Disposing it after the call stops later ticks.
            Using closer As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
                AddHandler closer.Tick, Sub()
                                            For Each box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                                box.Close()
                                                closed += 1
                                            Next
                                        End Sub
                CallPrivate(form, "BtnRestore_Click", Nothing, EventArgs.Empty)
            End Using
            ' Exactly one form was open: Form1 itself is never shown, so it is not in OpenForms.
            Assert.Equal(1, closed)
            Assert.Equal(Windows.Forms.Cursors.Default, form.Cursor)
            ' Comparing the text shows the server file is left exactly as written.
            Assert.Equal(Database, File.ReadAllText("Albatros32.xml"))

            Dim vars As New Dictionary(Of String, Object)
            Dim timers As New Dictionary(Of String, Double)
            Dim counters As New Dictionary(Of String, Integer)
            form.ReadAllNonVolatile(vars, timers, counters)
            CallPrivate(form, "StoreValuesToXml", vars, timers, counters)
            ' The values change, and the first timer in the backup is gone from the server.
            File.WriteAllText("Albatros32.xml", Database.Replace(OldTimer, "").Replace("2.5", "7").Replace("42", "1") _
                              .Replace("hello", "bye").Replace(">2<", ">5<").Replace("two", "six"))

            CallPrivate(form, "BtnRestore_Click", Nothing, EventArgs.Empty)

            Dim vars2 As New Dictionary(Of String, Object)
            Dim timers2 As New Dictionary(Of String, Double)
            Dim counters2 As New Dictionary(Of String, Integer)
            form.ReadAllNonVolatile(vars2, timers2, counters2)
            ' Old stays in the backup but no longer exists on the server, where looking it up
            ' throws ArgumentException. Restore must pass over it, and every other value must come
            ' back.
            timers.Remove("3.M1.Old")
            Assert.Equal(timers, timers2)
            Assert.Equal(counters, counters2)
            Assert.Equal(vars, vars2)
        End Using
    End Sub

    ''' <summary>
    ''' This class has no tie to the server's Variable; it offers the three member names that
    ''' GetVarSize reads, with fixed values.
    ''' </summary>
    Public Class VariableOfEveryColumnType
        Public Columns As Integer = 6
        Public Rows As Integer = 4
        Public Function GetColumnsInfo() As String()
            ' One descriptor per column type, plus one whose first character matches no known
            ' type.
            Return {"@ flag", "A integer", "B signed", "C real", "D text", "Z unknown"}
        End Function
    End Class

    <Fact>
    Public Sub VarSizeIsTheBytesOfARowTimesTheRows()
        Using form As New Form1
            ' (1 + 4 + 4 + 8 + 256 + 0) bytes a row, 4 rows.
            Assert.Equal(1092, form.GetVarSize(New VariableOfEveryColumnType))
        End Using
    End Sub

End Class
