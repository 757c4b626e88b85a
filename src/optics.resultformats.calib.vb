' Formats the current measurement result as CSV rows or as one XML document, and keeps the
' instrument's calibration records both in memory and in the sensor database. The result routines
' read module-wide state: result, config, methods, users, instrument, scales, tcs and lang. They
' also read the current calibration, so all of these must be populated before output is requested.
' Calibration is held in three item slots, current, last and factory, and each slot serialises
' itself into column lists, value lists or assignment lists for the SQL helper. load fills the
' slots from rows typed 0, 1 and 2, while save, backup and undo write them back. Each database
' routine opens the database at its start and closes it at its end.
Imports System.Xml

Partial Module optics

    ''' <summary>
    ''' Byte-backed, so each mode fits in a single byte; the members take the values 0, 1 and 2 in
    ''' declaration order.
    ''' </summary>
    Public Enum calmodes As Byte
        zero
        span
        autocal
    End Enum

    Partial Public Class classresult

        Enum outputmodes
            columnsonly
            dataonly
            columndata
        End Enum

        ''' <summary>
        ''' Builds either the header row or the data row for one result. Both branches test the same
        ''' conditions in the same order, so the optional columns line up between header and data.
        ''' forcetrace adds the batch and user columns even when the GLP settings leave them off.
        ''' For example, with only batch enabled and methods off, the header is
        ''' "date,time,batch,reading,temperature,od,methodscale,methodtc,tubelength".
        ''' </summary>
        Public Function outputcsv(ByVal header As Boolean, Optional ByVal forcetrace As Boolean = False, Optional ByVal terminatwithcrlf As Boolean = True) As String
            Dim data, returnstring As String

            'get concentration string
            data = formatreading(result.reading, result.numformat)
            returnstring = ""

            If header Then
                returnstring = "date,time,"
                If config.glp.batch Or forcetrace Then
                    returnstring &= "batch,"
                End If
                If config.glp.loguser Or forcetrace Then
                    ' Under the high_cfr protection level an extra column is inserted before the
                    ' user column. The data row fills that column with the literal text
                    ' "Operator", not with a stored value.
                    If users.protectionlevel = classusers.protectionlevels.high_cfr Then
                        returnstring &= "Operator, "
                    End If
                    returnstring &= "user, "
                End If
                returnstring &= "reading,temperature,od,"
                If methods.usemethods Then
                    returnstring &= "methodname,methodscale,methodtc,tubelength"
                Else
                    returnstring &= "methodscale,methodtc,tubelength"
                End If
            Else
                'process into csv file format
                returnstring = result.vdate & ", " & result.time & ", "
                ' This must mirror the header conditions above; otherwise values shift under the
                ' wrong column names.
                If config.glp.batch Or forcetrace Then
                    returnstring &= result.batch & ", "
                End If
                If config.glp.loguser Or forcetrace Then
                    If users.protectionlevel = classusers.protectionlevels.high_cfr Then
                        returnstring &= "Operator, "
                    End If
                    returnstring &= result.user & ", "
                End If
                ' The temperature comes from the first probe entry, and both it and OD are
                ' formatted to one decimal, so 23.46 is written as 23.5.
                returnstring &= data & ", " & result.temp(0).ToString("0.0") & ", " & result.od.ToString("0.0") & ", "
                If methods.usemethods Then
                    With methods.selectedmethod
                        ' The tube-length text comes from the method's own helper with the flags
                        ' (True, False). The name, scale and tc are appended unquoted, so a comma
                        ' inside any of them would split that field into extra columns.
                        returnstring &= .name & ", " & .scale & ", " & .tc & ", " & .returntubelentext(True, False)
                    End With
                Else
                    With methods.selectedmethod
                        returnstring &= .scale & ", " & .tc & ", " & .returntubelentext(True, False)
                    End With
                End If
                ' Degree signs become apostrophes in the data row only. For example, a
                ' compensation name containing °C is written with 'C instead. The header literals
                ' contain no degree sign.
                returnstring = returnstring.Replace("°", "'")
            End If

            ' Defaults to ending the row with CRLF; pass False when the caller joins rows itself.
            If terminatwithcrlf Then
                returnstring &= vbCrLf
            End If
            Return returnstring

        End Function

        ''' <summary>
        ''' Builds the XML with a single root, result, whose children are instrument, calibration,
        ''' method and final, in that order. Most sections depend on the selected method's secondary
        ''' mode, scale equation, stability mode and limit count. The whole document, declaration
        ''' included, is returned as one string.
        ''' </summary>
        Public Function outputxml() As String
            Dim XMLDoc As XmlDocument
            Dim XMLNode, XMLNode2, XMLNode3, XMLNodeSub, XMLNodeSub2, XMLNodeSub3, XMLNodeSub4 As XmlNode
            Dim xmldec As XmlNode
            Dim data, returnstring As String
            Dim i As Integer

            'get concentration string
            data = formatreading(result.reading, result.numformat)
            returnstring = ""

            'create xml document
            XMLDoc = New XmlDocument
            'create xml declaration
            xmldec = XMLDoc.CreateXmlDeclaration("1.0", "US-ASCII", "yes")
            ' The XML declaration has to be the document's first child, so it is appended before
            ' the root element. It declares US-ASCII encoding and standalone "yes".
            XMLDoc.AppendChild(xmldec)
            XMLNode = XMLDoc.CreateElement("result")
            XMLDoc.AppendChild(XMLNode)

            'instrument section
            XMLNode2 = createXMLNewNode(XMLDoc, XMLNode, "instrument")
            ' Free-text instrument fields go through formatstringforXML; the dates and numeric
            ' strings written later do not.
            createXMLInnerTextNode(XMLDoc, XMLNode2, "model", formatstringforXML(instrument.model))
            createXMLInnerTextNode(XMLDoc, XMLNode2, "serialno", formatstringforXML(instrument.serialno))
            createXMLInnerTextNode(XMLDoc, XMLNode2, "software", formatstringforXML(instrument.software(True, True, True)))
            'calibration section
            XMLNode3 = createXMLNewNode(XMLDoc, XMLNode, "calibration")
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "lastzero")
            ' The calibration dates come from the current calibration slot. Each date is paired
            ' with a format element: the configured date format in lower case plus " hh:mm:ss", so
            ' readers know how to parse the value.
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", calib.current.lastzerodate)
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "format", config.datetime.currentdateformat.ToLower & " hh:mm:ss")
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "lastspan")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", calib.current.lastspandate)
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "format", config.datetime.currentdateformat.ToLower & " hh:mm:ss")

            'method section
            XMLNode3 = createXMLNewNode(XMLDoc, XMLNode, "method")
            createXMLInnerTextNode(XMLDoc, XMLNode3, "name", formatstringforXML(methods.selectedmethod.name))
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "scales")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "fullscale", formatstringforXML(methods.selectedmethod.scale))
            ' The short scale is the identifier that scales.returnid maps from the full scale
            ' name; the tc entries below use tcs.returnid the same way.
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "shortscale", formatstringforXML(scales.returnid(methods.selectedmethod.scale)))
            ' A secondary mode above zero adds the secondary scale here. The tempcomps block and
            ' the final reading section repeat this same test.
            If methods.selectedmethod.secmode > 0 Then
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "secondfull", formatstringforXML(methods.selectedmethod.secscale))
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "secondshort", formatstringforXML(scales.returnid(methods.selectedmethod.secscale)))
            End If
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "tempcomps")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "fulltc", formatstringforXML(methods.selectedmethod.tc))
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "shorttc", formatstringforXML(tcs.returnid(methods.selectedmethod.tc)))
            If methods.selectedmethod.secmode > 0 Then
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "secondfull", formatstringforXML(methods.selectedmethod.sectc))
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "secondshort", formatstringforXML(tcs.returnid(methods.selectedmethod.sectc)))
            End If
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "tubelength")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", methods.selectedmethod.tubelength.ToString("0"))
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "mm")
            ' The set temperature is written only when a Peltier is fitted and the method name is
            ' neither exactly "zero" nor "span".
            If methods.selectedmethod.name <> "zero" And methods.selectedmethod.name <> "span" And instrument.usepeltier Then
                XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "settemp")
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", methods.selectedmethod.settemp.ToString("0.0"))
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "&apos;C")
            End If
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "stability")
            ' The mode's text comes from the language table at index 41 plus the mode number, so
            ' mode 2 reads entry 43.
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "mode", lang.values(41 + methods.selectedmethod.stability.mode))
            ' Mode 0 writes only the mode text. Mode 1 adds a count labelled seconds. Modes 2 and
            ' above add the parameter (language entry 36 plus parameter), the tolerance and the
            ' number of readings.
            If methods.selectedmethod.stability.mode = 1 Then
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "seconds", methods.selectedmethod.stability.noof.ToString)
            ElseIf methods.selectedmethod.stability.mode >= 2 Then
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "parameter", lang.values(36 + methods.selectedmethod.stability.parameter))
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "tolerance", methods.selectedmethod.stability.value.ToString)
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "readings", methods.selectedmethod.stability.noof.ToString)
            End If
            ' The multiplication factor is written for scale equations 100, 101 and 1 only.
            If methods.selectedmethod.scaleequation = 100 Or _
                methods.selectedmethod.scaleequation = 101 Or _
                methods.selectedmethod.scaleequation = 1 Then
                XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "multiplication")
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", methods.selectedmethod.multi.ToString)
            End If
            ' Only equation 100 has a range entry; its text is language entry 90 plus the method's
            ' range number.
            If methods.selectedmethod.scaleequation = 100 Then
                XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "range")
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "mode", formatstringforXML(lang.values(90 + methods.selectedmethod.range)))
            End If
            ' Up to three limits are written. limit1 needs at least one item and limit2 at least
            ' two, but limit3 needs exactly three items, so any fourth or later item is never
            ' written. With two items, limit1 and limit2 appear. Each limit's parameter text is
            ' language entry 87 plus the limit's parameter.
            If methods.selectedmethod.limits.items.Count > 0 Then
                XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "limits")
                XMLNodeSub3 = createXMLNewNode(XMLDoc, XMLNodeSub, "limit1")
                createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "parameter", lang.values(87 + methods.selectedmethod.limits.items(0).parameter))
                createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "lower", methods.selectedmethod.limits.items(0).lower.ToString)
                createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "upper", methods.selectedmethod.limits.items(0).upper.ToString)
                If methods.selectedmethod.limits.items.Count > 1 Then
                    XMLNodeSub3 = createXMLNewNode(XMLDoc, XMLNodeSub, "limit2")
                    createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "parameter", lang.values(87 + methods.selectedmethod.limits.items(1).parameter))
                    createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "lower", methods.selectedmethod.limits.items(1).lower.ToString)
                    createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "upper", methods.selectedmethod.limits.items(1).upper.ToString)
                End If
                If methods.selectedmethod.limits.items.Count = 3 Then
                    XMLNodeSub3 = createXMLNewNode(XMLDoc, XMLNodeSub, "limit3")
                    createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "parameter", lang.values(87 + methods.selectedmethod.limits.items(2).parameter))
                    createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "lower", methods.selectedmethod.limits.items(2).lower.ToString)
                    createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "upper", methods.selectedmethod.limits.items(2).upper.ToString)
                End If
                ' These equation-specific entries sit inside the limits block, so they appear only
                ' when the method has at least one limit. Equation 107 writes conc from
                ' eqconsts(3) at four decimals and moisture from eqconsts(4) at two decimals.
                ' Equation 104 writes nothing here.
                If methods.selectedmethod.scaleequation >= 102 Then
                    Select Case methods.selectedmethod.scaleequation
                        Case 102 'protein
                            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "conc")
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "g/100cm^3")
                        Case 107 'purity
                            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "conc")
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "g/100cm^3")
                            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "moisture")
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.eqconsts(4).ToString("0.00"))
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "%")
                        Case 103 'specrot
                            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "specrot")
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.eqconsts(2).ToString("0.0000"))
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "degree")
                        Case 104 'brix
                        Case 105 'lactose
                            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "conc")
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "g/l")
                        Case 106 'glucose
                            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode3, "conc")
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "g/l")
                    End Select
                End If
            End If

            'final data section
            XMLNode2 = createXMLNewNode(XMLDoc, XMLNode, "final")
            ' The result date carries the configured date format, and the time carries hh:mm:ss.
            ' Both values are written as stored on the result.
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "date")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.vdate)
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "format", config.datetime.currentdateformat.ToLower)
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "time")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.time)
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "format", "hh:mm:ss")
            ' The block appears when either GLP setting is on, and each child is then tested on
            ' its own. The element name is spelled traceabilty, so consumers must match that
            ' spelling exactly.
            If config.glp.batch Or config.glp.loguser Then
                XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "traceabilty")
                If config.glp.batch > 0 Then
                    createXMLInnerTextNode(XMLDoc, XMLNodeSub, "batch", formatstringforXML(result.batch))
                End If
                If config.glp.loguser > 0 Then
                    createXMLInnerTextNode(XMLDoc, XMLNodeSub, "operator", formatstringforXML(result.user))
                End If
            End If
            ' The value is the primary reading formatted at the top of the method. The secondary
            ' reading uses its own number format.
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "reading")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", data)
            If methods.selectedmethod.secmode > 0 Then
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "secondary", formatreading(result.secreading, result.secnumformat))
            End If
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "polstab")
            ' The stability status is written exactly as stored on the result.
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.stabstatus)
            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "od")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.od.ToString("0.0"))
            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "%")
            XMLNodeSub2 = createXMLNewNode(XMLDoc, XMLNode2, "temperatures")
            XMLNodeSub3 = createXMLNewNode(XMLDoc, XMLNodeSub2, "probe")
            createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "value", result.temp(0).ToString("0.0"))
            createXMLInnerTextNode(XMLDoc, XMLNodeSub3, "scale", "&apos;C")
            ' The data variable is reused here after the reading has already been written. The
            ' result is "pass" unless limitcount is above zero; with limitcount 1 it is "fail".
            If methods.selectedmethod.limits.items.Count > 0 Then
                XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "limit")
                data = "pass"
                If result.limitcount > 0 Then
                    data = "fail"
                End If
                createXMLInnerTextNode(XMLDoc, XMLNodeSub, "result", data)
            End If
            ' Equations 102, 103, 105, 106 and 107 each write an angle element from eqconsts(0),
            ' formatted with the primary number format. Equation 104 instead writes degreez from
            ' eqconsts(0), brix from eqconsts(3) at two decimals, and optionally sucrose.
            If methods.selectedmethod.scaleequation >= 102 Then
                Select Case methods.selectedmethod.scaleequation
                    Case 102, 107 'protein
                        XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "angle")
                        returnstring = formatreading(result.eqconsts(0), result.numformat)
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", returnstring)
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "degree")
                    Case 103 'specrot
                        XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "angle")
                        returnstring = formatreading(result.eqconsts(0), result.numformat)
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", returnstring)
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "degree")
                    Case 104 'brix
                        XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "degreez")
                        returnstring = formatreading(result.eqconsts(0), result.numformat)
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", returnstring)
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "iss (&apos;z)")
                        XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "brix")
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.eqconsts(3).ToString("0.00"))
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "%")
                        ' Sucrose is added only when the purity scale's fourth constant (index 3)
                        ' converts to the integer 3. Its value is eqconsts(5) at three decimals.
                        If CInt(scales.returnscale("purity").consts(3)) = 3 Then
                            XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "sucrose")
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", result.eqconsts(5).ToString("0.000"))
                            createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "%")
                        End If
                    Case 105 'lactose
                        returnstring = formatreading(result.eqconsts(0), result.numformat)
                        XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "angle")
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", returnstring)
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "degree")
                    Case 106 'glucose
                        returnstring = formatreading(result.eqconsts(0), result.numformat)
                        XMLNodeSub = createXMLNewNode(XMLDoc, XMLNode2, "angle")
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "value", returnstring)
                        createXMLInnerTextNode(XMLDoc, XMLNodeSub, "scale", "degree")
                End Select
            End If
            ' InnerXml returns the markup of the whole document, including the declaration.
            Return XMLDoc.InnerXml

        End Function

    End Class

    ''' <summary>
    ''' Holds a group of results. measurement(10) declares eleven slots, 0 to 10, each empty until
    ''' assigned, and count is a Byte.
    ''' </summary>
    Public Class classstatresult
        Public measurement(10) As classresult
        Public count As Byte
    End Class

    ''' <summary>
    ''' count tells save whether the last slot holds a valid backup. 1 means only current is valid
    ''' and 2 means last is valid too. backup sets it to 2, undo and factorysettings set it to 1,
    ''' and load derives it from the row types it finds.
    ''' </summary>
    Public Class classcalib
        Public Class classcalibitem
            ''' <summary>
            ''' Matches the type column in the items table: 0 is read into current, 1 into last, and
            ''' any other value into factory.
            ''' </summary>
            Public type As Integer

            Public info As String
            Public vledsp As Double
            Public spanaim As Double
            Public spanconst As Double
            Public lastzerodate As String
            Public lastzeroby As String
            Public lastzerodetails As String
            Public lastzeroaim As Double
            Public lastspandate As String
            Public lastspanby As String
            Public lastspandetails As String
            Public lastspanaim As Double
            ''' <summary>
            ''' load derives this from lastspandate, and factorysettings sets it to
            ''' DateTime.MaxValue.
            ''' </summary>
            Public lastspanday As DateTime

            ''' <summary>
            ''' Starts every new item from the full defaults rather than zeroed fields.
            ''' </summary>
            Public Sub New()
                initialise()
            End Sub

            ''' <summary>
            ''' When justthedetails is False, the span values are reset to their defaults and the
            ''' span date becomes a placeholder. When True, those values are kept and the span date
            ''' is stamped with the current time, using the first configured date format plus
            ''' 24-hour HH:mm (for example 14:05). Both paths reset the span operator, aim and
            ''' details. The zero fields are not touched.
            ''' </summary>
            Public Sub initialise(Optional ByVal justthedetails As Boolean = 0)
                If Not justthedetails Then
                    vledsp = 2.3
                    spanaim = 33.6
                    spanconst = 1
                    lastspandate = "--/--/-- --:--"
                Else
                    Dim nowdate As DateTime = Now
                    lastspandate = nowdate.ToString(config.datetime.dateformatstring(0)) & " " & nowdate.ToString("HH:mm")
                End If
                lastspanby = "factory"
                lastspanaim = 33.6
                lastspandetails = "-"
            End Sub

            Enum outputmodes
                columnsonly
                dataonly
                columndata
            End Enum

            ''' <summary>
            ''' The column list and the value list have to stay in the same order, because load
            ''' reads the table by position. Together with the type column that callers prepend,
            ''' there are twelve columns. Text fields pass through SQL.FormatString and are wrapped
            ''' in single quotes, while numbers are written unquoted. columndata produces name=value
            ''' pairs for an update.
            ''' </summary>
            Public Function output(ByVal outputmode As outputmodes) As String
                Dim returnstring As String
                'all 12 properties
                If outputmode = outputmodes.columnsonly Then
                    returnstring = "vledsp,spanaim,spanconst,"
                    returnstring &= "lastzerodate,lastzeroby,lastzerodetails,lastzeroaim,"
                    returnstring &= "lastspandate,lastspanby,lastspandetails,lastspanaim"
                ElseIf outputmode = outputmodes.dataonly Then
                    returnstring = vledsp.ToString & ","
                    returnstring &= spanaim.ToString & ","
                    returnstring &= spanconst.ToString & ","
                    returnstring &= "'" & SQL.FormatString(lastzerodate) & "',"
                    returnstring &= "'" & SQL.FormatString(lastzeroby) & "',"
                    returnstring &= "'" & SQL.FormatString(lastzerodetails) & "',"
                    returnstring &= lastzeroaim.ToString & ","
                    returnstring &= "'" & SQL.FormatString(lastspandate) & "',"
                    returnstring &= "'" & SQL.FormatString(lastspanby) & "',"
                    returnstring &= "'" & SQL.FormatString(lastspandetails) & "',"
                    returnstring &= lastspanaim.ToString
                Else
                    returnstring = "vledsp=" & vledsp.ToString & ","
                    returnstring &= "spanaim=" & spanaim.ToString & ","
                    returnstring &= "spanconst=" & spanconst.ToString & ","
                    returnstring &= "lastzerodate='" & SQL.FormatString(lastzerodate) & "',"
                    returnstring &= "lastzeroby='" & SQL.FormatString(lastzeroby) & "',"
                    returnstring &= "lastzerodetails='" & SQL.FormatString(lastzerodetails) & "',"
                    returnstring &= "lastzeroaim=" & lastzeroaim.ToString & ","
                    returnstring &= "lastspandate='" & SQL.FormatString(lastspandate) & "',"
                    returnstring &= "lastspanby='" & SQL.FormatString(lastspanby) & "',"
                    returnstring &= "lastspandetails='" & SQL.FormatString(lastspandetails) & "',"
                    returnstring &= "lastspanaim=" & lastspanaim.ToString
                End If
                Return returnstring
            End Function

        End Class

        Public current As classcalibitem
        Public last As classcalibitem
        Public factory As classcalibitem

        Public count As Byte
        ''' <summary>
        ''' Persisted separately from the item rows, in the config table under the lookup
        ''' calib_wavconst.
        ''' </summary>
        Public wavconst As Double
        Public methodselectedbeforespan As Integer

        Public Sub New()
            current = New classcalibitem
            last = New classcalibitem
            factory = New classcalibitem
        End Sub

        ''' <summary>
        ''' Resets all three slots, then replaces the items table with two rows built from the
        ''' current slot, typed 0 and 2. No type 1 row is written, which is consistent with count
        ''' being set to 1.
        ''' </summary>
        Public Sub initialise(Optional ByVal justthedetails As Boolean = 0)
            current.initialise(justthedetails)
            last.initialise(justthedetails)
            factory.initialise(justthedetails)
            count = 1
            ' DB_Open(True, ...) opens the sensor database. It is paired with DB_Open(False, "",
            ' "") at the end of each routine.
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\sensor.sdf", "<database-password>")
            SQL.Delete_All("items")
            SQL.Add_To_Table("items", "type," & calib.current.output(classcalib.classcalibitem.outputmodes.columnsonly), "0," & calib.current.output(classcalib.classcalibitem.outputmodes.dataonly))
            SQL.Add_To_Table("items", "type," & calib.current.output(classcalib.classcalibitem.outputmodes.columnsonly), "2," & calib.current.output(classcalib.classcalibitem.outputmodes.dataonly))
            SQL.DB_Open(False, "", "")
        End Sub

        ''' <summary>
        ''' Copies only the span-related fields from factory to current; the zero fields keep their
        ''' values. It also clears the calibration warning frequency and saves the calibration
        ''' config. The calibration rows are not written here, so save must follow for the database
        ''' to match.
        ''' </summary>
        Public Sub factorysettings()
            current.type = factory.type
            current.info = factory.info
            current.vledsp = factory.vledsp
            current.spanaim = factory.spanaim
            current.spanconst = factory.spanconst
            current.lastspanaim = factory.lastspanaim
            current.lastspanby = factory.lastspanby
            current.lastspandate = factory.lastspandate
            current.lastspanday = DateTime.MaxValue
            current.lastspandetails = factory.lastspandetails
            config.calib.warningfreq = 0
            config.calib.save(True)
            calib.count = 1
        End Sub

        ''' <summary>
        ''' Reads up to three item rows, routing each one by its type column into a slot. count is
        ''' raised to 1 by a type 0 row and to 2 by a type 1 row, so rows typed 0 and 2 give a count
        ''' of 1. The function returns True only when the items table is read; wavconst is read
        ''' afterwards either way.
        ''' </summary>
        Public Function load() As Boolean
            Dim count, i As Integer
            Dim x As String = ""
            Dim success As Boolean
            ' The buffer is indexed as (column, row); the twelve columns are 0 to 11.
            Dim table(50, 3) As String
            Dim tempcal As classcalibitem

            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\sensor.sdf", "<database-password>")

            'get calibration details
            success = SQL.Get_Table("items", table, 0, _
                        count, "", "type," & current.output(classcalib.classcalibitem.outputmodes.columnsonly), "")
            If success Then
                load = True
                i = 0
                tempcal = New classcalibitem
                Me.count = 0
                ' Stops at whichever is smaller: the number of rows returned or three.
                While i < count And i < 3
                    If CInt(table(0, i)) = 0 Then
                        ' tempcal refers to the existing slot object, so the assignments below
                        ' update that slot in place.
                        tempcal = calib.current
                        If Me.count < 1 Then
                            Me.count = 1
                        End If
                    ElseIf CInt(table(0, i)) = 1 Then
                        tempcal = calib.last
                        If Me.count < 2 Then
                            Me.count = 2
                        End If
                    Else
                        tempcal = calib.factory
                    End If
                    ' The table cells are strings and are converted implicitly into the numeric
                    ' fields. Non-numeric text in a numeric column raises an exception.
                    tempcal.type = table(0, i)
                    tempcal.info = ""
                    tempcal.vledsp = table(1, i)
                    tempcal.spanaim = table(2, i)
                    tempcal.spanconst = table(3, i)
                    tempcal.lastzerodate = table(4, i)
                    tempcal.lastzeroby = table(5, i)
                    tempcal.lastzerodetails = table(6, i)
                    tempcal.lastzeroaim = table(7, i)
                    tempcal.lastspandate = table(8, i)
                    tempcal.lastspanby = table(9, i)
                    tempcal.lastspandetails = table(10, i)
                    tempcal.lastspanaim = table(11, i)
                    ' When convertdatestrtodate reports failure, the span day falls back to the
                    ' current time.
                    If Not convertdatestrtodate(tempcal.lastspandate, tempcal.lastspanday) Then
                        tempcal.lastspanday = Now
                    End If
                    i = i + 1
                End While
            End If
            success = SQL.Get_Text_Generic("value", "config", "lookup='calib_wavconst'", x)
            If success Then
                calib.wavconst = Convert.ToDouble(x)
            End If

            SQL.DB_Open(False, "", "")

        End Function

        ''' <summary>
        ''' Updates the type 0 and type 2 rows from the current and factory slots. The type 1 row is
        ''' updated only when count shows a valid backup. wavconst is then written to config, and
        ''' after the database closes, instruments at wavelength 850 also save their instrument
        ''' settings.
        ''' </summary>
        Public Function save() As Boolean
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\sensor.sdf", "<database-password>")
            SQL.Edit_Table("items", calib.current.output(classcalib.classcalibitem.outputmodes.columndata), "type=0")
            If count > 1 Then
                SQL.Edit_Table("items", calib.last.output(classcalib.classcalibitem.outputmodes.columndata), "type=1")
            Else
                ' With count at 1, the leftover last row is removed, but only when the helper
                ' reports more than two rows.
                If SQL.Count("items", "type", "") > 2 Then
                    SQL.Delete("items", "type=1")
                End If
            End If
            SQL.Edit_Table("items", calib.factory.output(classcalib.classcalibitem.outputmodes.columndata), "type=2")
            SQL.Edit_Table("config", "value=" & calib.wavconst.ToString, "lookup='calib_wavconst'")
            SQL.DB_Open(False, "", "")
            If instrument.wavelength = 850 Then
                instrument.save()
            End If
        End Function

        ''' <summary>
        ''' Copies the current span fields into last in memory; the zero fields are not copied. In
        ''' the database, the order of steps matters. The old type 1 row is deleted first so that
        ''' retyping does not create two type 1 rows. Then the type 0 row is retyped to 1, and only
        ''' after that is a fresh type 0 row inserted, so the new row is not retyped.
        ''' </summary>
        Public Sub backup()
            last.type = current.type
            last.info = current.info
            last.vledsp = current.vledsp
            last.spanaim = current.spanaim
            last.spanconst = current.spanconst
            last.lastspanaim = current.lastspanaim
            last.lastspanby = current.lastspanby
            last.lastspandate = current.lastspandate
            last.lastspanday = current.lastspanday
            last.lastspandetails = current.lastspandetails

            count = 2
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\sensor.sdf", "<database-password>")
            SQL.Delete("items", "type=1")
            SQL.Edit_Table("items", "type=1", "type=0")
            SQL.Add_To_Table("items", "type," & calib.current.output(classcalib.classcalibitem.outputmodes.columnsonly), "0," & calib.current.output(classcalib.classcalibitem.outputmodes.dataonly))
            SQL.DB_Open(False, "", "")
        End Sub

        ''' <summary>
        ''' Restores the span fields from last into current. In the database, the current row is
        ''' deleted before the last row is retyped to 0, which avoids having two type 0 rows.
        ''' Afterwards no type 1 row remains, matching count 1.
        ''' </summary>
        Public Sub undo()
            current.type = last.type
            current.info = last.info
            current.vledsp = last.vledsp
            current.spanaim = last.spanaim
            current.spanconst = last.spanconst
            current.lastspanaim = last.lastspanaim
            current.lastspanby = last.lastspanby
            current.lastspandate = last.lastspandate
            current.lastspanday = last.lastspanday
            current.lastspandetails = last.lastspandetails
            count = 1
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\sensor.sdf", "<database-password>")
            SQL.Delete("items", "type=0")
            SQL.Edit_Table("items", "type=0", "type=1")
            SQL.DB_Open(False, "", "")
        End Sub

    End Class

    'working arrays
    Public Class classworkings
        Public phase As Double
        Public phasezero As Double
        Public phaseod As Double
        Public phaserange As Double
        Public phasetc As Double
        Public phasespan As Double
        Public phasemulti As Double
        Public degree As Double
        Public cancelled As Byte 'cal operation was cancelled 1 = true, 0 = false
        Public errorcode As Byte
        Public temprt() As Single 'temperature read from sensor
        Public tempdegcunscaled() As Single 'temp in degc after interpolation, before scaling
        Public tempdegc() As Single 'temp in degc after interpolation and scaling. (scaling usually just the adding of the degc offset)
        Public consts() As Single 'scale constants
        ''' <summary>
        ''' ReDim sizes the arrays by upper bound: temprt(7) and the two other temperature arrays
        ''' each hold eight values (0 to 7), and consts(6) holds seven.
        ''' </summary>
        Public Sub New()
            ReDim temprt(7)
            ReDim tempdegcunscaled(7)
            ReDim tempdegc(7)
            ReDim consts(6)
        End Sub
    End Class

End Module
