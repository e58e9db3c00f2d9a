' Stand-in for the automation server "Albatros32.Application", which commands the plant's controllers and
' can't be had here. It holds only the members that GlobVarBackup calls, and keeps its devices, groups,
' modules and variables in Albatros32.xml in the working folder, read and written with System.Xml.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Xml

<ProgId("Albatros32.Application")>
Public Class Application

    Private ReadOnly m_fileName As String = IO.Path.GetFullPath("Albatros32.xml")
    Private ReadOnly m_document As New XmlDocument

    ' Fails when Albatros32.xml is missing, as the real server fails when it cannot start.
    Public Sub New()
        m_document.PreserveWhitespace = True
        m_document.Load(m_fileName)
    End Sub

    ' The devices, each with its groups, modules and variables.
    Public ReadOnly Property Configuration As IEnumerable
        Get
            Dim devices As New List(Of Device)
            For Each e As XmlElement In m_document.SelectNodes("/configuration/device")
                devices.Add(New Device(Me, e))
            Next
            Return devices
        End Get
    End Property

    ' Finds a variable by its full name "address.group.module.name", where a dot follows only a
    ' non-empty group or module name.
    Public Function Variable(ByVal name As String) As Variable
        For Each e As XmlElement In m_document.SelectNodes("//variable")
            Dim key As String = e.SelectSingleNode("ancestor::device/@address").Value & "."
            For Each part As XmlElement In e.SelectNodes("ancestor::group | ancestor::module")
                If part.GetAttribute("name") <> "" Then key &= part.GetAttribute("name") & "."
            Next
            If key & e.GetAttribute("name") = name Then Return New Variable(Me, e)
        Next
        Throw New ArgumentException("Unknown variable: " & name)
    End Function

    ' Writes one value at a 1-based row and column.
    Public Sub SetDataElement(ByVal name As String, ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
        Variable(name).SetCell(row - 1, column - 1, value)
        Save()
    End Sub

    ' Writes the value of a timer or counter.
    Public Sub SetDeviceStatus(ByVal name As String, ByVal value As Object)
        SetDataElement(name, 1, 1, value)
    End Sub

    Friend Sub Save()
        m_document.Save(m_fileName)
    End Sub

End Class

' A device, which enumerates its groups.
Public Class Device
    Inherits Folder

    Friend Sub New(ByVal server As Application, ByVal element As XmlElement)
        MyBase.New(server, element)
    End Sub

    Public ReadOnly Property Address As Integer
        Get
            Return XmlConvert.ToInt32(m_element.GetAttribute("address"))
        End Get
    End Property

    Public ReadOnly Property Connected As Boolean
        Get
            Return XmlConvert.ToBoolean(m_element.GetAttribute("connected"))
        End Get
    End Property

End Class

' A group, which enumerates its modules, or a module, which enumerates its variables.
Public Class Folder
    Implements IEnumerable

    Private ReadOnly m_server As Application
    Protected ReadOnly m_element As XmlElement

    Friend Sub New(ByVal server As Application, ByVal element As XmlElement)
        m_server = server
        m_element = element
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_element.GetAttribute("name")
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim items As New List(Of Object)
        For Each e As XmlElement In m_element.SelectNodes("*")
            items.Add(If(e.Name = "variable", New Variable(m_server, e), CObj(New Folder(m_server, e))))
        Next
        Return items.GetEnumerator()
    End Function

End Class

' A variable: a table of rows, whose columns are typed by the first character of their descriptor
' (@ flag, A integer, B signed integer, C real, D ASCII string).
Public Class Variable

    Private ReadOnly m_server As Application
    Private ReadOnly m_element As XmlElement

    Friend Sub New(ByVal server As Application, ByVal element As XmlElement)
        m_server = server
        m_element = element
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_element.GetAttribute("name")
        End Get
    End Property

    ' 6 timer, 7 counter, 33 single value, 35 vector, 38 matrix.
    Public ReadOnly Property Type As Integer
        Get
            Return XmlConvert.ToInt32(m_element.GetAttribute("type"))
        End Get
    End Property

    Public ReadOnly Property Columns As Integer
        Get
            Return m_element.SelectNodes("column").Count
        End Get
    End Property

    Public ReadOnly Property Rows As Integer
        Get
            Return m_element.SelectNodes("row").Count
        End Get
    End Property

    Public Function GetColumnsInfo() As String()
        Dim info As New List(Of String)
        For Each column As XmlNode In m_element.SelectNodes("column")
            info.Add(column.InnerText)
        Next
        Return info.ToArray()
    End Function

    ' The value at the first row and column.
    Public ReadOnly Property Value As Object
        Get
            Return GetCell(0, 0)
        End Get
    End Property

    ' A 0-based rows x columns array for a matrix; for any other variable a 0-based array of all its
    ' values, row after row.
    Public Function GetData() As Array
        If Type = 38 Then
            Dim m(Rows - 1, Columns - 1) As Object
            For r As Integer = 0 To Rows - 1
                For c As Integer = 0 To Columns - 1
                    m(r, c) = GetCell(r, c)
                Next
            Next
            Return m
        End If
        Dim v(Rows * Columns - 1) As Object
        For i As Integer = 0 To v.Length - 1
            v(i) = GetCell(i \ Columns, i Mod Columns)
        Next
        Return v
    End Function

    ' Takes an array shaped as GetData gives it, and saves the file.
    Public Sub SetData(ByVal data As Array)
        If data.Rank = 2 Then
            For r As Integer = 0 To data.GetUpperBound(0)
                For c As Integer = 0 To data.GetUpperBound(1)
                    SetCell(r, c, data.GetValue(r, c))
                Next
            Next
        Else
            For i As Integer = 0 To data.GetUpperBound(0)
                SetCell(i \ Columns, i Mod Columns, data.GetValue(i))
            Next
        End If
        m_server.Save()
    End Sub

    Private Function Cell(ByVal row As Integer, ByVal column As Integer) As XmlNode
        Return m_element.SelectNodes("row")(row).SelectNodes("value")(column)
    End Function

    Private Function GetCell(ByVal row As Integer, ByVal column As Integer) As Object
        Dim text As String = Cell(row, column).InnerText
        Select Case m_element.SelectNodes("column")(column).InnerText(0)
            Case "A"c, "B"c
                Return XmlConvert.ToInt32(text)
            Case "C"c
                Return XmlConvert.ToDouble(text)
            Case Else
                Return text
        End Select
    End Function

    Friend Sub SetCell(ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
        Cell(row, column).InnerText = Convert.ToString(value, CultureInfo.InvariantCulture)
    End Sub

End Class
