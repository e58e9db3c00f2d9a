Imports System.Xml
''' <summary>
''' Backs up the retained global values of every connected controller to an XML file and writes them
''' back on restore. Keys in the file are the full variable names used by the automation server.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' This is a relative path, so backup and restore use the file in the current working
    ''' directory.
    ''' </summary>
    Private m_xmlFileName As String = "GlobVarBackup.xml"
    Private m_deltaReadAllData As TimeSpan
    Private m_deltaReadVars As TimeSpan

    Private Sub BtnBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackup.Click
        ' Ritorna le variabili GPL per tutti i moduli e le salva su disco
        Dim vars As New Dictionary(Of String, Object)
        Dim timers As New Dictionary(Of String, Double)
        Dim counters As New Dictionary(Of String, Integer)

        Me.Cursor = Cursors.WaitCursor
        ' The result is False only when the automation server cannot be started. Errors on single
        ' variables are not reported here.
        Dim fOk As Boolean = ReadAllNonVolatile(vars, timers, counters)
        Me.Cursor = Cursors.Default
        If fOk Then
            ' Salva i valori correnti delle variabili nel file XML su disco
            StoreValuesToXml(vars, timers, counters)
            ' Visualizza il messaggio che segnala i risultati
            Dim crlf As String = Environment.NewLine
            Dim s1 As String = String.Format("File name: {0}", m_xmlFileName)
            Dim s2 As String = String.Format(crlf & "{0} timers, {1} contatori, {2} variabili" & _
                                             crlf & "Durata ciclo di lettura: {3} ms, di cui {4} ms per le variabili", _
                                             timers.Count, counters.Count, vars.Count, _
                                             m_deltaReadAllData.TotalMilliseconds, m_deltaReadVars.TotalMilliseconds)
            MessageBox.Show("Global variables saved on disk for all connected modules." & _
                            crlf & s1 & s2, Me.Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Failed to save the global variables on disk.", Me.Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole XML file first and only then opens the server and writes the values.
    ''' </summary>
    Private Sub BtnRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestore.Click
        Dim vars As New Dictionary(Of String, Object)
        Dim timers As New Dictionary(Of String, Double)
        Dim counters As New Dictionary(Of String, Integer)

        Me.Cursor = Cursors.WaitCursor
        ' Legge i valori memorizzati nel file XML su disco
        Try
            ReadValuesFromXml(vars, timers, counters)
        Catch ex As Exception
            ' A missing or unreadable file restores nothing.
            Me.Cursor = Cursors.Default
            MessageBox.Show("Failed to read the global variables from disk." & Environment.NewLine & ex.Message, _
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Effettua il restore: scrive i valori memorizzati nel database PLC
        WriteAllVariables(vars, timers, counters)
        Me.Cursor = Cursors.Default
    End Sub

    ' Effettua il collegamento alla Sidac e restituisce l'oggetto Albatros
    '  per accedere al database PLC
    Private Function StartAlbatros() As Object
        Dim objAlbatros As Object
        Try
            objAlbatros = CreateObject("Albatros32.Application")
        Catch ex As Exception
            ' oggetto non abilitato
            objAlbatros = Nothing
        End Try
        If objAlbatros Is Nothing Then
            MsgBox("Unable to start Albatros application")
        End If

        Return objAlbatros
    End Function

    ' scrive le variabili specificate sull'XML
    Private Sub StoreValuesToXml(ByVal vars As Dictionary(Of String, Object), _
                                 ByVal timers As Dictionary(Of String, Double), _
                                 ByVal counters As Dictionary(Of String, Integer))

        Dim xmlsettings As New XmlWriterSettings
        xmlsettings.Indent = True
        xmlsettings.IndentChars = vbTab
        ' An existing file with this name is overwritten on every backup.
        Dim xmlw As XmlWriter = XmlWriter.Create(m_xmlFileName, xmlsettings)

        ' StartDocument
        xmlw.WriteStartDocument()

        ' StartElement (devices)
        xmlw.WriteStartElement("devices")

        ' scrive tutti i timer
        If timers.Count > 0 Then
            xmlw.WriteStartElement("timers")
            For Each s As KeyValuePair(Of String, Double) In timers
                Dim key As String = s.Key
                Dim value As Double = s.Value
                xmlw.WriteStartElement("timer")
                xmlw.WriteAttributeString("name", key)
                xmlw.WriteString(value.ToString)
                xmlw.WriteEndElement()        'timer
            Next
            ' EndElement (timers)
            xmlw.WriteEndElement()
        End If

        ' scrive tutti i counter
        If counters.Count > 0 Then
            xmlw.WriteStartElement("counters")
            For Each s As KeyValuePair(Of String, Integer) In counters
                Dim key As String = s.Key
                Dim value As Integer = s.Value
                xmlw.WriteStartElement("counter")
                xmlw.WriteAttributeString("name", key)
                xmlw.WriteString(value.ToString)
                xmlw.WriteEndElement()    'counter
            Next
            ' EndElement (counters)
            xmlw.WriteEndElement()
        End If

        ' scrive tutte le variabili
        ' StartElement (variables)
        If vars.Count > 0 Then
            xmlw.WriteStartElement("variables")
            For Each s As KeyValuePair(Of String, Object) In vars
                Dim key As String = s.Key
                Dim value As Object = s.Value
                ' Any array whose rank is not 2 is written as a vector; everything else is written
                ' as a single value using its ToString.
                Select Case If(TypeOf value Is Array, If(CType(value, Array).Rank = 2, 2, 1), 0)
                    Case 0
                        ' singolo valore
                        xmlw.WriteStartElement("var")
                        xmlw.WriteAttributeString("name", key)
                        xmlw.WriteString(value.ToString)
                        xmlw.WriteEndElement()      ' var
                    Case 1
                        ' vector
                        ' ' StartElement (vector)
                        Dim arr As Array = CType(value, Array)
                        Dim n As Integer = arr.GetUpperBound(0)
                        xmlw.WriteStartElement("vector")
                        xmlw.WriteAttributeString("name", key)
                        For i As Integer = 0 To n
                            ' The element is converted to String through late binding, so vectors
                            ' are always saved as text whatever their element type.
                            Dim s2 As String = arr(i)
                            ' ' StartElement (value)
                            xmlw.WriteStartElement("value")
                            ' Indices are written 1-based. ReadValuesFromXml subtracts 1 again, so
                            ' both sides must change together.
                            xmlw.WriteAttributeString("idx", i + 1)
                            xmlw.WriteString(s2)
                            ' ' EndElement (value)
                            xmlw.WriteEndElement()
                        Next
                        ' EndElement (vector)
                        xmlw.WriteEndElement()
                    Case 2
                        ' matrix
                        Dim m As Array = CType(value, Array)
                        Dim nr As Integer = m.GetUpperBound(0)
                        Dim nc As Integer = m.GetUpperBound(1)
                        ' ' StartElement (matrix)
                        xmlw.WriteStartElement("matrix")
                        xmlw.WriteAttributeString("name", key)
                        For r As Integer = 0 To nr
                            For c As Integer = 0 To nc
                                Dim s2 As String = m(r, c)
                                ' ' StartElement (value)
                                xmlw.WriteStartElement("value")
                                ' Row and column are 1-based, matching the reader, which stores
                                ' m(r - 1, c - 1).
                                xmlw.WriteAttributeString("r", r + 1)
                                xmlw.WriteAttributeString("c", c + 1)
                                xmlw.WriteString(s2)
                                ' ' EndElement (value)
                                xmlw.WriteEndElement()
                            Next
                        Next
                        ' EndElement (matrix)
                        xmlw.WriteEndElement()
                End Select
            Next
            ' EndElement (variables)
            xmlw.WriteEndElement()
        End If

        ' EndElement (devices)
        xmlw.WriteEndElement()

        ' EndDocument
        xmlw.WriteEndDocument()

        xmlw.Flush()
        xmlw.Close()
    End Sub

    ' legge le variabili specificate dal file XML
    Public Sub ReadValuesFromXml(ByRef variabili As Dictionary(Of String, Object), _
                                 ByRef timers As Dictionary(Of String, Double), _
                                 ByRef contatori As Dictionary(Of String, Integer))
        Dim xmlsettings As New XmlReaderSettings()
        Dim xmlr As XmlReader = XmlReader.Create(m_xmlFileName, xmlsettings)

        ' Skips the XML declaration and positions the reader on the devices root.
        xmlr.MoveToContent()
        Dim varname As String = ""
        Dim s As String = ""
        Dim idx As Integer
        Dim idy As Integer
        Dim xindexes As ArrayList = New ArrayList
        Dim yindexes As ArrayList = New ArrayList
        Dim zvalue As ArrayList = New ArrayList
        Dim lastvartype As Integer
        ' The loop is a flat state machine. The name, type and last text value set while reading a
        ' start element or text are consumed when the matching end element arrives.
        Do While xmlr.Read()
            Select Case xmlr.NodeType

                Case XmlNodeType.Element
                    ' An element with empty text has no Text node: its value starts empty.
                    s = ""
                    Dim transition As Integer = 0
                    Select Case xmlr.Name
                        Case "timer"
                            lastvartype = 6
                            transition = 1
                        Case "counter"
                            lastvartype = 7
                            transition = 1
                        Case "var"
                            lastvartype = 33
                            transition = 1
                        Case "vector"
                            lastvartype = 35
                            transition = 1
                            xindexes.Clear()
                            yindexes.Clear()
                            zvalue.Clear()
                        Case "matrix"
                            lastvartype = 38
                            transition = 1
                            xindexes.Clear()
                            yindexes.Clear()
                            zvalue.Clear()
                        Case "value"
                            transition = 2
                        Case Else
                            ' skip non-significant node
                    End Select

                    ' cerca il tag 'name' sugli elementi timer, counters e variabili
                    If transition = 1 Then
                        ' Only the first attribute is checked for "name". StoreValuesToXml always
                        ' writes name as the only attribute of timer, counter, var, vector and
                        ' matrix.
                        xmlr.MoveToAttribute(0)
                        If xmlr.Name = "name" Then
                            varname = xmlr.Value
                        End If
                        ' Moves the reader back from the attribute to its element so the next Read
                        ' continues from the element.
                        xmlr.MoveToContent()
                    End If

                    ' cerca i tag 'idx', 'r', 'c' sugli elementi value
                    If transition = 2 Then
                        Dim i As Integer
                        For i = 0 To xmlr.AttributeCount - 1
                            xmlr.MoveToAttribute(i)
                            Select Case xmlr.Name
                                Case "idx"
                                    ' "idx" for vectors and "r" for matrices share idx, and both
                                    ' end up in xindexes.
                                    idx = Integer.Parse(xmlr.Value)
                                Case "r"
                                    idx = Integer.Parse(xmlr.Value)
                                Case "c"
                                    idy = Integer.Parse(xmlr.Value)
                            End Select
                        Next
                        xmlr.MoveToContent()
                    End If

                ' A value of spaces alone arrives as a Whitespace node, as indentation does. Indentation
                ' never stands just before the end of a timer, counter, var or value element.
                Case XmlNodeType.Text, XmlNodeType.Whitespace
                    s = xmlr.Value

                Case XmlNodeType.EndElement
                    ' salva le variabili appena lette nel dizionario
                    Select Case xmlr.Name
                        Case "timer"
                            ' Double.Parse and the writer's ToString both use the current culture.
                            ' A file restores correctly under the culture it was written in.
                            timers(varname) = Double.Parse(s)
                        Case "counter"
                            contatori(varname) = Integer.Parse(s)
                        Case "var"
                            variabili(varname) = s
                        Case "vector"
                            ' cerca il massimo indice del vettore
                            Dim maxx As Integer = 0
                            For Each xi As Object In xindexes
                                If xi > maxx Then maxx = xi
                            Next
                            ' crea il vettore
                            Dim v(maxx - 1) As Object
                            For i As Integer = 0 To zvalue.Count - 1
                                ' Converts the 1-based index from the file back to the 0-based
                                ' array position.
                                Dim x As Integer = xindexes(i) - 1
                                v(x) = zvalue(i)
                            Next
                            variabili(varname) = v
                        Case "matrix"
                            ' cerca il massimo indice di riga e colonna della matrice
                            Dim maxx As Integer = 0
                            Dim maxy As Integer = 0
                            ' This reuses the outer idx and idy variables. The next value element
                            ' sets them again before they are read.
                            For Each idx In xindexes
                                If idx > maxx Then maxx = idx
                            Next
                            For Each idy In yindexes
                                If idy > maxy Then maxy = idy
                            Next
                            ' crea la matrice bidimensionale
                            Dim m(maxx - 1, maxy - 1) As Object
                            For i As Integer = 0 To zvalue.Count - 1
                                Dim x As Integer = xindexes(i) - 1
                                Dim y As Integer = yindexes(i) - 1
                                m(x, y) = zvalue(i)
                            Next
                            variabili(varname) = m
                        Case "value"
                            ' lastvartype still holds the enclosing vector or matrix, because
                            ' value elements only appear inside those.
                            If lastvartype = 35 Then
                                ' elemento di un vettore
                                xindexes.Add(idx)
                                zvalue.Add(s)
                            End If
                            If lastvartype = 38 Then
                                ' elemento di una matrice
                                xindexes.Add(idx)
                                yindexes.Add(idy)
                                zvalue.Add(s)
                            End If
                        Case Else
                            ' skip non-significant node
                    End Select

            End Select
        Loop
        xmlr.Close()
    End Sub

    '** ===============================================================================================
    'Funzione Leggi_Variabili_GPL
    ' Scopo:    legge le variabili nel database GPL della Sidac e le inserisce nella collezione
    '           passata in input come argomento
    ' Ingresso: Rif riferimento ad una collezione vuota, viene riempita dalla funzione
    ' Uscite:   Rif riferimento alla stessa collezione passata, di cui la funzione ha aggiunto le variabili
    '
    '** ===============================================================================================
    Public Function ReadAllNonVolatile(ByRef variabili As Dictionary(Of String, Object), _
                                       ByRef timers As Dictionary(Of String, Double), _
                                       ByRef contatori As Dictionary(Of String, Integer)) As Boolean
        Dim objAlbatros As Object = StartAlbatros()
        ' Both timings are reset before the server check, so a failed start reports zero
        ' durations.
        m_deltaReadAllData = TimeSpan.Zero
        m_deltaReadVars = TimeSpan.Zero
        If objAlbatros Is Nothing Then
            Return False
        End If

        ' legge tutte le variabili e le inserisce nel dictionary. 
        ' Nel caso di variabili strutturate, è necessario leggerne il dimensionamento e
        '  poi leggerne tutti gli elementi
        Dim starttime As DateTime = Now
        Dim devices As Object = objAlbatros.Configuration
        For Each dev As Object In devices
            ' Devices that are not connected contribute nothing, so their values are never saved.
            If dev.Connected <> False Then
                Dim group As Object
                ' Gruppi della sidac
                For Each group In dev
                    Dim conf As Object 'CollectionConf3
                    ' modules
                    For Each conf In group
                        Dim var As Object  'variable
                        For Each var In conf
                            ' aggiunge il nome modulo alla chiave univoca
                            Dim vname As String = ""
                            ' The key is "address.group.module.name", and a dot is added only
                            ' after a non-empty group or module name. For example, address 3,
                            ' group "", module "M1" and variable "T" give "3.M1.T". Restore passes
                            ' this key directly to the server, so the format must stay stable.
                            vname = dev.Address.ToString & "."
                            vname += group.Name
                            If group.Name <> "" Then vname &= "."
                            vname &= conf.Name
                            If conf.Name <> "" Then vname &= "."
                            ' aggiunge il nome variabile alla chiave univoca
                            vname &= var.Name

                            ' Any error reading one variable drops only that variable. The
                            ' function still returns True, so the backup succeeds with fewer
                            ' entries.
                            Try
                                ' These type codes must match the lastvartype values used in
                                ' ReadValuesFromXml: 6 timer, 7 counter, 33 single value, 35
                                ' vector, 38 matrix.
                                If var.Type = 33 _
                                Or var.Type = 35 _
                                Or var.Type = 38 Then
                                    ' variabile, stringa o array
                                    Dim starttime2 As DateTime = Now
                                    ' Variables estimated above 1024 bytes are left out of the
                                    ' backup. A single string column is 256 bytes per row, so 5
                                    ' rows (1280) are skipped. Skipped variables do not add to the
                                    ' variable read time.
                                    If GetVarSize(var) > 1024 Then
                                        Continue For
                                    End If
                                    If var.Type = 33 Then
                                        variabili.Item(vname) = var.Value
                                    ElseIf var.Type = 35 Then
                                        variabili.Item(vname) = var.GetData()
                                    ElseIf var.Type = 38 Then
                                        variabili.Item(vname) = var.GetData()
                                    Else
                                        ' do nothing
                                    End If
                                    Dim endtime2 As DateTime = Now
                                    ' Only reads of single values, vectors and matrices add to
                                    ' this total. Timers and counters are counted only in the
                                    ' overall duration.
                                    m_deltaReadVars += (endtime2 - starttime2)
                                End If
                                If var.Type = 6 Then
                                    ' timer
                                    timers.Item(vname) = var.Value
                                End If
                                If var.Type = 7 Then
                                    ' contatore
                                    contatori.Item(vname) = var.Value
                                End If

                            Catch ex As Exception
                                'probabilmente qualche carattere strano gli fa i dispetti
                            End Try
                        Next
                    Next
                Next
            End If
        Next
        Dim endtime As DateTime = Now
        m_deltaReadAllData = (endtime - starttime)

        ' operazione completata con successo
        Return True
    End Function
    '** ===============================================================================================
    'Funzione dimensione_Variabile_GPL
    ' Scopo:    determina la dimensione in byte della variabile passata come argomento
    ' Ingresso: variable tipo albatri.variable, per il quale vogliamo calcolare la dimensione
    ' Uscite:   Intero con la dimensione richiesta della variabile
    '** ===============================================================================================

    Public Function GetVarSize(ByVal variable As Object) As Integer
        Dim dimensione_riga As Integer
        Dim indice_colonna As Integer
        Dim dimensione_totale As Integer
        Dim colonne As Integer
        Dim righe As Integer
        Dim info_colonne As Object
        Dim info_colonna As String

        colonne = variable.Columns
        righe = variable.Rows
        info_colonne = variable.GetColumnsInfo
        dimensione_riga = 0
        For indice_colonna = 0 To colonne - 1
            info_colonna = info_colonne(indice_colonna)
            ' The first character of each column descriptor gives the column type. Unknown types
            ' add 0 bytes. Columns "A", "C" and "D" give 4 + 8 + 256 = 268 bytes per row, and 4
            ' rows give 1072.
            Select Case info_colonna(0)
                Case "@"c 'segnalatore
                    dimensione_riga = dimensione_riga + 1
                Case "A"c 'intero
                    dimensione_riga = dimensione_riga + 4
                Case "B"c 'intero con segno
                    dimensione_riga = dimensione_riga + 4
                Case "C"c 'reale
                    dimensione_riga = dimensione_riga + 8
                Case "D"c ' stringa ascii
                    dimensione_riga = dimensione_riga + 256
                Case Else
                    ' do nothing
            End Select
        Next
        ' The estimate is the row size times the number of rows.
        dimensione_totale = dimensione_riga * righe

        Return dimensione_totale
    End Function

    ' Scrive tutti i valori passati come argomento nel database PLC
    '
    Private Sub WriteAllVariables(ByVal vars As Dictionary(Of String, Object), _
                                  ByVal timers As Dictionary(Of String, Double), _
                                  ByVal counters As Dictionary(Of String, Integer))

        Dim objAlbatros As Object = StartAlbatros()
        If objAlbatros Is Nothing Then
            Return
        End If

        ' scrive tutti i timer
        Dim ntimer, ncounter, nvar As Integer
        ' Timers are written first, then counters, then variables.
        For Each s As KeyValuePair(Of String, Double) In timers
            Dim nomevar As String = s.Key
            Dim val As Double = s.Value

            ' A failing entry is counted and skipped, so one bad name does not stop the remaining
            ' writes.
            Try
                objAlbatros.SetDeviceStatus(nomevar, val)

            Catch ex As Exception
                ntimer += 1
            End Try
        Next

        ' scrive tutti i counter
        For Each s As KeyValuePair(Of String, Integer) In counters
            Dim nomevar As String = s.Key
            ' Counters are sent as Double through the same call used for timers.
            Dim val As Double = s.Value

            Try
                objAlbatros.SetDeviceStatus(nomevar, val)

            Catch ex As Exception
                ncounter += 1
            End Try
        Next

        ' scrive tutte le variabili
        For Each s As KeyValuePair(Of String, Object) In vars
            Dim nomevar As String = s.Key
            Dim valore As Object = s.Value

            Dim var As Object
            Try
                ' Arrays are written whole through the variable object. Single values go to row 1,
                ' column 1.
                If TypeOf valore Is Array Then
                    ' ** array
                    var = objAlbatros.Variable(nomevar)
                    var.SetData(valore)
                Else
                    ' ** variabile singola
                    objAlbatros.SetDataElement(nomevar, 1, 1, valore)
                End If

            Catch ex As Exception
                ' variabile non esistente sui PLC GPL
                nvar += 1
            End Try
        Next
    End Sub


End Class
