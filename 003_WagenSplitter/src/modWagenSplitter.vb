' Splits one optimisation XML file into one file per carriage number, read from the CarriageNo or
' WagenNr attributes. WagenSplitter loads the document into the shared xml field, and getWagen
' gathers the distinct numbers into colW. If there is more than one number, each pass resets the
' shared builders and colS and calls splitWagen, which copies the matching bar blocks into sb and
' records their steel part numbers in colS. It then calls getStahlFromStahlTeile, which copies the
' steel blocks for those numbers into sbs. The two calls must run in that order because the second
' only reads colS, and every routine reports errors through msgBoxComm.
Imports System.Xml
Imports System.IO

Module modWagenSplitter
    ''' <summary>
    ''' Distinct carriage values as text, keyed by the same text, in the order getWagen first meets
    ''' them. Texts such as "03" and "3" are separate entries even though Val gives 3 for both.
    ''' </summary>
    Dim colW As Collection
    ''' <summary>
    ''' Steel part numbers, as text keys, wanted for the current carriage. It is refilled for each
    ''' carriage by getStahlNrFromPVCTeil and read by getStahlFromStahlTeile and delDiffStahlNr.
    ''' </summary>
    Dim colS As Collection
    ''' <summary>
    ''' The XML text of the carriage file being built, which holds the Optidaten section and then
    ''' the optional StahlOptidaten section.
    ''' </summary>
    Dim sb As System.Text.StringBuilder
    Dim sbe As System.Text.StringBuilder
    ''' <summary>
    ''' The filtered steel blocks for the current carriage, which are inserted into sb only when
    ''' this is not empty.
    ''' </summary>
    Dim sbs As System.Text.StringBuilder
    Dim sx As XmlDocument
    ''' <summary>
    ''' The source document is created once and reused, so each Load replaces what an earlier call
    ''' left in it.
    ''' </summary>
    Dim xml As New XmlDocument
    Public flagStop As Boolean = True
    ''' <summary>
    ''' Returns 0 on success and 1 on any failure. After a failure, files for earlier carriages may
    ''' already be written and the source file is kept, except when it could not be loaded at all.
    ''' </summary>
    Public Function WagenSplitter(fName As String) As Integer
        Try
            colW = New Collection
            Dim fNameBase As String
            ' This gives the full path without its extension, and any "-W" suffix is then cut off.
            ' For example, C:\in\job-W0003.xml gives C:\in\job-W0003 and then C:\in\job.
            fNameBase = System.IO.Path.GetDirectoryName(fName) + "\" + System.IO.Path.GetFileNameWithoutExtension(fName)
            If fNameBase.Contains("-W") Then
                ' InStr is 1-based, so Substring(0, p - 1) keeps exactly the text before "-W".
                Dim p As Short = InStr(fNameBase, "-W", CompareMethod.Binary)
                fNameBase = fNameBase.Substring(0, p - 1)
            End If
            Dim fnameW As String

            ' A file that is not well-formed XML is renamed to name.wer, replacing any older .wer
            ' file, so that it is not picked up again. The rename is best effort and its own
            ' errors are ignored.
            Try
                xml.Load(fName)
            Catch ex As Exception
                msgBoxComm(" Error load XML:" & fName & vbCrLf & ex.ToString, MsgBoxStyle.SystemModal, ex)
                Try
                    If File.Exists(fName) Then
                        If File.Exists(fName & ".wer") Then
                            File.Delete(fName & ".wer")
                        End If
                        File.Move(fName, fName & ".wer")
                    End If

                Catch ex2 As Exception
                End Try

                Return 1
            End Try

            getWagen(xml.ChildNodes(0))
            ' With zero or one carriage number no splitting is needed, and the file is only
            ' renamed. When no number is found, it is named with carriage 0, for example
            ' job-W0000.xml.
            If colW.Count <= 1 Then
                Dim w As Integer = 0
                ' colW(1) is the stored text, converted to Integer here, so a non-numeric value
                ' would land in the outer Catch.
                If colW.Count = 1 Then w = colW(1)
                fnameW = fNameBase & "-W" & Format(w, "0000") & ".xml"
                If File.Exists(fnameW) Then File.Delete(fnameW)
                File.Move(fName, fnameW)
            Else
                ' One output file is made per distinct value. Val turns the text into the number
                ' compared against each attribute, and Format pads it to four digits, so 7 becomes
                ' -W0007.
                For Each s As String In colW
                    Dim w As Integer = Val(s)

                    ' All per-carriage state is reset here, because splitWagen and
                    ' getStahlNrFromPVCTeil append to these fields rather than returning results.
                    sb = New System.Text.StringBuilder
                    sbe = New System.Text.StringBuilder
                    sbs = New System.Text.StringBuilder

                    sx = New XmlDocument
                    colS = New Collection

                    sb.AppendLine("<Datei>")
                    sb.AppendLine("<OptiZuschnittdaten>")
                    sb.AppendLine("<Optidaten>")

                    splitWagen(xml.ChildNodes(0), w)
                    sb.AppendLine("</Optidaten>")

                    ' Steel blocks are looked up only when the bar parts referenced at least one
                    ' steel part number.
                    If colS.Count > 0 Then
                        getStahlFromStahlTeile(xml.ChildNodes(0))
                        If sbs.ToString <> "" Then
                            sb.AppendLine("<StahlOptidaten>")
                            sb.AppendLine(sbs.ToString)
                            sb.AppendLine("</StahlOptidaten>")
                        End If
                    End If

                    sb.AppendLine("</OptiZuschnittdaten>")
                    sb.AppendLine("</Datei>")
                    fnameW = fNameBase & "-W" & Format(w, "0000") & ".xml"
                    If File.Exists(fnameW) Then File.Delete(fnameW)

                    ' The text is parsed back before saving, so malformed output stops the run
                    ' with return code 1 instead of writing a broken file.
                    Dim sxOut As XmlDocument
                    Try
                        sxOut = New XmlDocument
                        sxOut.LoadXml(sb.ToString)
                        sxOut.Save(fnameW)
                    Catch ex As Exception
                        msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
                        Return 1
                    End Try

                Next
                ' The source is removed only after every carriage file has been saved.
                File.Delete(fName)
            End If

        Catch ex As Exception
            msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
            Return 1
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Walks the whole tree recursively and adds each new carriage attribute value to colW. The
    ''' return value is always False, and colW must be created before the call.
    ''' </summary>
    Public Function getWagen(ByVal nl As XmlNode) As Boolean
        Dim retVal As Boolean = False
        Try
            Dim nla As XmlAttributeCollection = nl.Attributes
            If Not nla Is Nothing Then
                For Each nlax As XmlAttribute In nla
                    Select Case nlax.Name
                        Case "CarriageNo", "WagenNr"
                            ' The Contains check keeps nodes that are reached more than once, or
                            ' repeated values, from raising a duplicate-key error.
                            If Not colW.Contains(nlax.Value) Then
                                colW.Add(nlax.Value, nlax.Value)
                            End If

                    End Select
                Next
            End If
            If Not retVal Then
                If nl.HasChildNodes Then
                    Dim nlx As XmlNode
                    For Each nlx In nl.ChildNodes
                        getWagen(nlx)
                    Next
                Else
                    ' A leaf that is not an element also visits its next sibling, so top-level
                    ' text, comment or declaration nodes lead on to the nodes after them.
                    If nl.NodeType <> XmlNodeType.Element Then
                        If Not nl.NextSibling Is Nothing Then getWagen(nl.NextSibling)
                    End If
                End If
            End If

        Catch ex As Exception
            msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
            Return False
        End Try

        Return retVal

    End Function
    ''' <summary>
    ''' Removes, from a cloned bar block, every child whose carriage attribute has a different Val.
    ''' Children without such an attribute are kept.
    ''' </summary>
    Public Function delDiffWagenNr(ByRef nl As XmlNode, ByVal wagen As Integer) As Boolean
        Dim retVal As Boolean = True
        Try
loop1:

            For Each nlx As XmlNode In nl.ChildNodes()
                Dim nla As XmlAttributeCollection = nlx.Attributes
                If Not nla Is Nothing Then
                    For Each nlax As XmlAttribute In nla
                        Select Case nlax.Name
                            Case "CarriageNo", "WagenNr"
                                If Val(nlax.Value) <> wagen Then
                                    nl.RemoveChild(nlx)
                                    ' Removing a child during For Each would break the
                                    ' enumeration, so the scan restarts from the first child after
                                    ' each removal.
                                    GoTo loop1

                                End If
                        End Select
                    Next

                End If

            Next


        Catch ex As Exception
            msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
            Return False
        End Try

        Return retVal

    End Function
    ''' <summary>
    ''' Searches recursively for Stabdaten or BarData nodes. For a matching node it appends a
    ''' filtered copy to sb and records its steel part numbers, and it returns True only when a
    ''' child there carried a carriage attribute.
    ''' </summary>
    Public Function splitWagen(ByVal nl As XmlNode, ByVal wagen As Integer) As Boolean
        Dim retVal As Boolean = False
        Try
            Dim b2 As Boolean = False
            retVal = False
            Select Case nl.Name
                Case "Stabdaten", "BarData"
                    If nl.HasChildNodes Then
                        For Each nlx As XmlNode In nl.ChildNodes
                            Dim nla As XmlAttributeCollection = nlx.Attributes
                            If Not nla Is Nothing Then
                                For Each nlax As XmlAttribute In nla
                                    Select Case nlax.Name
                                        Case "CarriageNo", "WagenNr"
                                            retVal = True
                                            If Val(nlax.Value) = wagen Then
                                                ' The parent of nlx is nl itself, so the whole bar
                                                ' block is cloned and the source document is left
                                                ' unchanged for the next carriage.
                                                Dim nout As XmlNode = nlx.ParentNode.CloneNode(True)
                                                delDiffWagenNr(nout, wagen)
                                                sb.AppendLine(nout.OuterXml)
                                                getStahlNrFromPVCTeil(nout)
                                                ' The block has been copied once, so the jump skips
                                                ' its other children. Because b2 is still False, the
                                                ' block is not searched any deeper either.
                                                GoTo _next1
                                            End If

                                    End Select
                                Next
                            End If
                        Next
                    End If
                ' Any other node is only a container, and its children are searched instead.
                Case Else
                    b2 = True
            End Select

_next1:
            If b2 Then
                If nl.HasChildNodes Then
                    For Each nlx As XmlNode In nl.ChildNodes
                        splitWagen(nlx, wagen)
                    Next
                Else
                    ' Only top-level nodes follow their sibling: inside an element the loop
                    ' above already visits every child.
                    If nl.NodeType <> XmlNodeType.Element And nl.ParentNode.NodeType = XmlNodeType.Document Then
                        If Not nl.NextSibling Is Nothing Then splitWagen(nl.NextSibling, wagen)
                    End If
                End If
            End If

        Catch ex As Exception
            msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
            Return False
        End Try

        Return retVal

    End Function
    ''' <summary>
    ''' Reads every Teiledaten or PieceData child of a copied bar block and adds its positive steel
    ''' part numbers to colS. If a part has StahlTeileNr1, StahlTeileNr2 or StahlTeileNr, those are
    ''' used; otherwise its own TeileNr is used.
    ''' </summary>
    Public Function getStahlNrFromPVCTeil(ByVal nls As XmlNode) As Boolean
        Dim retVal As Boolean = False
        Try
            For Each nlxl As XmlNode In nls.ChildNodes
                Select Case nlxl.Name
                    Case "Teiledaten", "PieceData"
                        Dim b As Boolean = False
                        Dim st As Integer = -1
                        Dim st2 As Integer = -1
                        Dim st1 As Integer = -1
                        Dim teileNr As Integer = -1
                        Dim nla As XmlAttributeCollection = nlxl.Attributes
                        If Not nla Is Nothing Then
                            b = False
                            For Each nlax As XmlAttribute In nla
                                Select Case nlax.Name
                                    Case "StahlTeileNr1"
                                        st1 = Val(nlax.Value)
                                        b = True
                                    Case "StahlTeileNr2"
                                        st2 = Val(nlax.Value)
                                        b = True
                                    Case "StahlTeileNr"
                                        st = Val(nlax.Value)
                                        b = True
                                    Case "TeileNr"
                                        teileNr = Val(nlax.Value)
                                End Select
                            Next
                        End If

                        ' b is set as soon as any steel attribute exists, even one with value 0.
                        ' In that case TeileNr is ignored for the part, and nothing may be added.
                        If Not b Then

                            If teileNr > 0 Then
                                Try
                                    ' Collection.Add throws on a key already present. The throw is
                                    ' caught here and shown, and the number stays in colS once.
                                    colS.Add(teileNr.ToString, teileNr.ToString)
                                Catch ex As Exception
                                    msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
                                End Try

                            End If

                        Else
                            If st > 0 Then
                                Try
                                    colS.Add(st.ToString, st.ToString)
                                Catch ex As Exception
                                    msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
                                End Try

                            End If
                            If st1 > 0 Then
                                Try
                                    colS.Add(st1.ToString, st1.ToString)
                                Catch ex As Exception
                                    msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
                                End Try
                            End If
                            If st2 > 0 Then
                                Try
                                    colS.Add(st2.ToString, st2.ToString)
                                Catch ex As Exception
                                    msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
                                End Try
                            End If
                        End If
                End Select
            Next

        Catch ex As Exception
            msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
            Return False
        End Try
        Return retVal

    End Function
    ''' <summary>
    ''' Removes, from a copied steel block, every child whose TeileNr or PieceNo is not in colS. A
    ''' value that Val reads as 0 is always removed, because only numbers above 0 enter colS.
    ''' </summary>
    Public Function delDiffStahlNr(ByRef nl As XmlNode) As Boolean
        Dim retVal As Boolean = True
        Try
loop1:
            If nl.HasChildNodes Then
                For Each nlx As XmlNode In nl.ChildNodes()
                    Dim nla As XmlAttributeCollection = nlx.Attributes
                    If Not nla Is Nothing Then
                        Dim sNr As Integer
                        For Each nlax As XmlAttribute In nla
                            Select Case nlax.Name
                                Case "TeileNr", "PieceNo"
                                    sNr = Val(nlax.Value)
                                    ' The scan restarts after each removal for the same reason as
                                    ' in delDiffWagenNr, and children without these attributes
                                    ' stay.
                                    If Not colS.Contains(sNr.ToString) Then
                                        nl.RemoveChild(nlx)
                                        GoTo loop1
                                    End If
                            End Select
                        Next

                    End If

                Next
            End If


        Catch ex As Exception
            msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
            Return False
        End Try

        Return retVal

    End Function
    ''' <summary>
    ''' Mirrors splitWagen for SteelBarData or StahlStabdaten nodes. The first child whose number is
    ''' in colS causes a filtered copy of the whole block to be added to sbs, and the return value
    ''' is always False.
    ''' </summary>
    Public Function getStahlFromStahlTeile(ByVal nl As XmlNode) As Boolean
        Dim retVal As Boolean = False
        Try
            Dim b2 As Boolean = False
            Dim nr As Integer
            Select Case nl.Name
                Case "SteelBarData", "StahlStabdaten"
                    For Each nlx As XmlNode In nl.ChildNodes
                        Dim nla As XmlAttributeCollection = nlx.Attributes
                        If Not nla Is Nothing Then
                            For Each nlax As XmlAttribute In nla
                                Select Case nlax.Name
                                    Case "TeileNr", "PieceNo"
                                        nr = Val(nlax.Value)
                                        If colS.Contains(nr.ToString) Then
                                            Dim nout As XmlNode = nlx.ParentNode.CloneNode(True)
                                            delDiffStahlNr(nout)
                                            ' A copy left with no children after filtering adds
                                            ' nothing to sbs.
                                            If nout.HasChildNodes Then sbs.AppendLine(nout.OuterXml)
                                            GoTo _next1
                                        End If

                                End Select
                            Next
                        End If
                    Next
                Case Else
                    b2 = True
            End Select
_next1:
            If b2 Then
                If nl.HasChildNodes Then
                    For Each nlx As XmlNode In nl.ChildNodes
                        getStahlFromStahlTeile(nlx)
                    Next
                Else
                    If nl.NodeType <> XmlNodeType.Element And nl.ParentNode.NodeType = XmlNodeType.Document Then
                        If Not nl.NextSibling Is Nothing Then getStahlFromStahlTeile(nl.NextSibling)
                    End If
                End If
            End If

        Catch ex As Exception
            retVal = False
            msgBoxComm(ex.ToString, MsgBoxStyle.SystemModal, ex)
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Shows Msg with an application-named, system-modal box. When an exception is given, it adds
    ''' the exception's stack trace and the current call stack, and any failure while building or
    ''' showing the message is ignored.
    ''' </summary>
    Friend Sub msgBoxComm(ByVal Msg As String, ByVal style As MsgBoxStyle, Optional ByVal ex As Exception = Nothing)
        Dim m As String = Msg
        Try
            If Not ex Is Nothing Then
                Dim st As New StackTrace(ex, True)
                m &= vbCrLf & "StackTrace: " & vbCrLf & st.ToString
                ' Skipping two frames leaves out this routine and the frame just above it, so the
                ' trace starts further up the chain of callers.
                st = New StackTrace(2, True)
                m &= vbCrLf & vbCrLf & st.ToString
            End If
        Catch ex1 As Exception

        End Try

        Try
            MsgBox(m, MsgBoxStyle.SystemModal, Application.ProductName)
        Catch ex1 As Exception

        End Try
    End Sub

End Module
