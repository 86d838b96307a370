' Mirrors the machining data in an XML job file along the length of each piece. For each bar that
' is to be mirrored, it swaps the on-cut and off-cut angles and cut heights of every piece,
' measures the steel insert depths from the other end, and replaces the X position of each
' machining operation with piece length minus position. XMLSpiegeln decides for each bar whether
' to mirror: it looks the bar's profile up in a Jet .mdb profile database, or, with option 11,
' mirrors every bar that names a profile. It then walks from bar rows to piece rows
' (mirrorPieceData), from pieces to tool rows (mirrorTooldata) and on to treatment rows
' (mirrorTreatment). A Mirrored attribute on piece and treatment rows records the state already
' applied, and the helpers report failure only through the shared sErr field; on any error the
' input file is renamed with an .er suffix instead of being rewritten.
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.IO

Module modXMLSpiegeln
    ''' <summary>
    ''' Set only when XMLSpiegeln is called with an empty profile path; it then holds the startup
    ''' folder, or that folder's parent when the parent has a System subfolder.
    ''' </summary>
    Friend appPath As String
    Dim sb As System.Text.StringBuilder
    ''' <summary>
    ''' Error text shared by all routines here. XMLSpiegeln resets it on entry, and any non-empty
    ''' value makes it reject the file; the helper subs report failure only by setting it.
    ''' </summary>
    Dim sErr As String
    Friend flagStop As Boolean = True
    ''' <summary>
    ''' Last piece number read by mirrorPieceData, used only in error texts. It is not reset between
    ''' rows or calls, so a row without a piece-number column reports the previous piece's number.
    ''' </summary>
    Private teileNr As Integer = 0

    ''' <summary>
    ''' Mirrors the XML file fName in place and returns 0, or returns 1 after an error has been
    ''' shown. vOption 11 skips the database and mirrors every bar that has a profile name. Any
    ''' other value takes the mirror flag from the profile database at pName, or from the default
    ''' database path when pName is empty.
    ''' </summary>
    Public Function XMLSpiegeln(ByVal vOption As Short, ByVal fName As String, ByVal pName As String) As Integer
        Dim ret As Integer = 0
        Dim dsFile As System.Data.DataSet
        Dim dsProfil As System.Data.DataSet
        Dim dvProfil As DataView = Nothing

        sErr = ""
        'check if path filename and keyword are solid
        Try
            ' Any exception while locating the default database is swallowed. pName may then stay
            ' empty, and unless vOption is 11 the database open below fails and the file is
            ' rejected.
            If pName = "" Then
                appPath = Application.StartupPath()
                Dim subStr As String = System.IO.Path.GetFileName(appPath)
                If subStr.Length > 0 Then
                    ' Cuts off the last folder name and its backslash to get the parent folder:
                    ' for D:\Tools\bin the name bin has 3 characters, so the first 12 - 3 - 1 = 8
                    ' characters give D:\Tools.
                    subStr = appPath.Substring(0, appPath.Length - subStr.Length - 1)
                    If Directory.Exists(subStr & "\System") Then
                        appPath = subStr
                    End If
                End If
                pName = appPath & "\Profil\Profildatenbank.mdb"
            End If
        Catch ex As Exception

        End Try

        'load profildatabase
        Try
            ' With option 11 no database is read and dvProfil stays Nothing; the bar loop below
            ' only uses it when vOption is not 11.
            If vOption <> 11 Then
                dsProfil = New DataSet
                Dim sqlStr As String
                Dim adapter As System.Data.OleDb.OleDbDataAdapter
                Dim myConn As OleDbConnection

                myConn = New OleDbConnection(getConnStr(pName))
                sqlStr = "Select * from profilliste"
                adapter = New OleDbDataAdapter(sqlStr, myConn)
                adapter.AcceptChangesDuringUpdate = True
                adapter.AcceptChangesDuringFill = True
                ' The whole profilliste table is loaded into memory once, and each bar then
                ' filters this view instead of querying the database again.
                adapter.Fill(dsProfil, "Profil")
                dvProfil = dsProfil.Tables("Profil").DefaultView
                myConn.Close()
            End If
        Catch ex As Exception
            sErr = "Error open Profildatabase!" & ex.ToString
            ' A database failure jumps straight to the error block, so the XML file is not read at
            ' all and is renamed to .er.
            GoTo ErrHandle
        End Try

        Try
            'load filedata
            dsFile = New DataSet
            ' ReadXml infers tables and parent-child relations from the element nesting, and the
            ' relation loops below rely on them to go from bars to pieces to tools and treatments.
            dsFile.ReadXml(fName)
            For Each changingTable As DataTable In dsFile.Tables
                Select Case changingTable.TableName.ToUpper
                    ' Every row of an OPTIDATA or OPTIDATEN table is marked Mirrored = 1, whatever
                    ' the option or profile data say. The column is mapped as an attribute, so it
                    ' is written as an XML attribute of each row element.
                    Case "OPTIDATA", "OPTIDATEN"
                        If Not changingTable.Columns.Contains("Mirrored") Then
                            Dim column As DataColumn = New DataColumn("Mirrored")
                            column.ColumnMapping = MappingType.Attribute
                            changingTable.Columns.Add(column)
                        End If
                        For Each changingRow As DataRow In changingTable.Rows
                            changingRow("Mirrored") = 1
                        Next
                    ' Bar rows decide whether their pieces are mirrored; spiegeln is 1 for
                    ' mirroring and 0 otherwise.
                    Case "STABDATEN", "BARDATA"
                        For Each changingRow As DataRow In changingTable.Rows
                            'check if profil must be changed
                            Dim profilName As String = ""
                            For Each col As DataColumn In changingTable.Columns
                                Select Case col.Caption.ToUpper
                                    Case "PROFILNAME", "PROFILENAME"
                                        Try
                                            ' A DBNull value cannot be assigned to the string and
                                            ' throws. The error is ignored, profilName stays
                                            ' empty, and the bar is left unmirrored.
                                            profilName = changingRow(col.Caption)
                                        Catch ex As Exception

                                        End Try
                                        ' Only the first profile-name column found is used.
                                        Exit For
                                End Select
                            Next
                            ' Bars without a readable profile name are not passed to
                            ' mirrorPieceData at all, so their pieces keep their values.
                            If profilName <> "" Then
                                Dim spiegeln As Short = 0
                                ' Single quotes in the profile name are doubled so the filter
                                ' expression stays valid, e.g. L'50 becomes ProfilName='L''50'.
                                ' Only the first matching profile row is used, and an unknown
                                ' profile means no mirroring.
                                If vOption <> 11 Then
                                    'search now the mirror property from profildatabase
                                    dvProfil.RowFilter = "ProfilName='" & profilName.Replace("'", "''") & "'"
                                    If dvProfil.Count = 0 Then
                                        spiegeln = 0
                                    Else
                                        Try
                                            ' The flag must convert to a Short; a null or
                                            ' non-numeric value aborts the whole file through the
                                            ' error block.
                                            spiegeln = CShort(dvProfil(0).Row("BearbeitungenSpiegeln"))
                                        Catch ex As Exception
                                            sErr = "Error read Column: BearbeitungenSpiegeln " & vbCrLf & ex.ToString
                                            GoTo ErrHandle
                                        End Try
                                    End If
                                Else
                                    ' Option 11 forces mirroring for every bar that names a
                                    ' profile.
                                    spiegeln = 1
                                End If

                                ' Only child tables named PIECEDATA or TEILEDATEN are handled
                                ' here; tools and treatments are reached through the pieces.
                                For Each children As DataRelation In changingTable.ChildRelations
                                    Dim childTable As String = children.ChildTable.ToString.ToUpper
                                    Select Case childTable
                                        Case "PIECEDATA", "TEILEDATEN"
                                            Dim changingChildRows() As DataRow = changingRow.GetChildRows(children.RelationName)
                                            'now mirror piecedata
                                            mirrorPieceData(changingChildRows, spiegeln)
                                    End Select
                                    ' mirrorPieceData and its helpers report errors only through
                                    ' sErr, so sErr is checked after each relation. An error stops
                                    ' all further work and skips the write below.
                                    If sErr <> "" Then
                                        GoTo ErrHandle
                                    End If
                                Next
                            End If
                        Next
                End Select
            Next
            ' Only when no error was recorded, the data is written to a temporary file that then
            ' replaces the input file, so a failed write leaves the input file whole.
            dsFile.WriteXml(fName & ".tmp")
            File.Replace(fName & ".tmp", fName, Nothing)
        Catch ex As Exception
            ' Errors while reading or writing the XML, including a failed File.Replace, end here
            ' and go on to the error block.
            sErr = "Error load xml !" & ex.ToString
        End Try

ErrHandle:
        If sErr <> "" Then
            Try
                ' On error the input file is moved aside to fName.er, replacing any older .er
                ' file, so fName no longer exists afterwards. A leftover .tmp file is not removed
                ' here.
                If File.Exists(fName) Then
                    If File.Exists(fName & ".er") Then
                        File.Delete(fName & ".er")
                    End If
                    File.Move(fName, fName & ".er")
                End If
            Catch ex As Exception
                ' A failure of the rename is appended to the message and not raised.
                sErr = sErr & ControlChars.NewLine & ex.ToString
            End Try
            ' The system-modal box blocks this call until the user closes it, so the caller
            ' receives the return value only after that.
            MsgBox(" Error mirror filedata: " & fName & ControlChars.NewLine & sErr, MsgBoxStyle.SystemModal)
            ret = 1
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Handles the piece rows of one bar. It turns their length, steel, angle and cut-height values
    ''' into numbers and swaps the on-cut and off-cut values when spiegeln differs from the row's
    ''' stored Mirrored value. It then recomputes the steel depths and passes each piece's length on
    ''' to the treatment and tool routines. All sourceRows come from one child table, so the first
    ''' row's table stands for all of them.
    ''' </summary>
    Private Sub mirrorPieceData(ByRef sourceRows() As DataRow, ByVal spiegeln As Short)
        Try
            ' An empty array returns at once; if the count itself cannot be taken, the sub also
            ' returns without changing anything.
            If sourceRows.Count = 0 Then
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try

        Try
            Dim sourceTable As DataTable = sourceRows(0).Table

            ' The column is added to the table, so once added, every piece row of that table has
            ' it; rows read from the file start with no value there.
            If Not sourceTable.Columns.Contains("Mirrored") Then
                Dim column As DataColumn = New DataColumn("Mirrored")
                column.ColumnMapping = MappingType.Attribute
                sourceTable.Columns.Add(column)
            End If

            For Each sourceRow As DataRow In sourceRows
                ' Each value defaults to 0 and each column name to empty. An empty name means the
                ' column was not found or not read, and the swap below then leaves that column
                ' alone.
                Dim mirrored As Short = 0
                Dim newAngleOnCut As Double = 0
                Dim newAngleOffCut As Double = 0
                Dim newCutHeightOnCut As Double = 0
                Dim newCutHeightOffCut As Double = 0
                Dim newAngleOnCutID As Double = 0
                Dim newAngleOffCutID As Double = 0
                Dim angleOnCutColumnName As String = ""
                Dim angleOffCutColumnName As String = ""
                Dim cutHeightOnCutColumnName As String = ""
                Dim cutHeightOffCutColumnName As String = ""
                Dim angleOnCutIDColumnName As String = ""
                Dim angleOffCutIDColumnName As String = ""
                Dim pieceLength As Double = 0
                Dim newSteelLength As Double = 0
                Dim newSteelDepth As Double = 0
                Dim steelLengthColumnName As String = ""
                Dim steelDepthColumnName As String = ""
                Dim newSteelLength1 As Double = 0
                Dim newSteelDepth1 As Double = 0
                Dim steelLength1ColumnName As String = ""
                Dim steelDepth1ColumnName As String = ""
                Dim newSteelLength2 As Double = 0
                Dim newSteelDepth2 As Double = 0
                Dim steelLength2ColumnName As String = ""
                Dim steelDepth2ColumnName As String = ""

                Try
                    ' The previous state is read before it is overwritten; a missing, empty or
                    ' non-numeric value counts as 0, meaning not mirrored.
                    mirrored = sourceRow("Mirrored")
                Catch ex As Exception
                    mirrored = 0
                End Try
                ' The row is marked with the requested state at once, so it ends in that state
                ' even when the swap below changes nothing.
                sourceRow("Mirrored") = spiegeln
                ' The Do loop exists so that the column scan can restart with Continue Do after a
                ' column is added, because changing Columns while For Each enumerates it would
                ' make the enumeration fail. A normal pass ends at Exit Do.
                Do
                    For Each sourceColumn In sourceTable.Columns
                        Select Case sourceColumn.Caption.ToUpper
                            Case "TEILENR", "PIECENO"
                                Try
                                    ' The number text is converted to Integer; a non-numeric piece
                                    ' number throws and sets 0.
                                    teileNr = sourceRow(sourceColumn.Caption).ToString
                                Catch ex As Exception
                                    teileNr = 0
                                End Try
                            ' The piece length feeds the steel-depth formula and is passed down to
                            ' the treatment routines. If the column is missing, empty or
                            ' unparsable, the length stays 0, and mirrorTreatment then reports a
                            ' data-format error for any position it has to mirror.
                            Case "LAENGE", "LENGTH", "TEILELAENGE"
                                Try
                                    Dim value As String = sourceRow(sourceColumn.Caption).ToString
                                    If Len(value) > 0 Then
                                        ' The text is given the current culture's decimal
                                        ' separator before conversion, so 12.5 on a machine with a
                                        ' comma separator becomes 12,5 and converts to 12.5. The
                                        ' number is then written back into the row.
                                        If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                            pieceLength = value.Replace(".", ",")
                                        Else
                                            pieceLength = value.Replace(",", ".")
                                        End If
                                        sourceRow(sourceColumn.Caption) = pieceLength
                                    End If
                                Catch ex As Exception
                                    pieceLength = 0
                                End Try
                            Case "STAHLLAENGE", "STEELLENGTH"
                                Try
                                    Dim value As String = sourceRow(sourceColumn.Caption).ToString
                                    If Len(value) > 0 Then
                                        If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                            newSteelLength = value.Replace(".", ",")
                                        Else
                                            newSteelLength = value.Replace(",", ".")
                                        End If
                                        sourceRow(sourceColumn.Caption) = newSteelLength
                                    End If
                                    ' The column name is recorded even for an empty value, which
                                    ' stays 0. It is not recorded when the conversion throws,
                                    ' because the exception skips this line.
                                    steelLengthColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                            ' The numbered steel length and depth columns repeat this handling,
                            ' each with its own variables and its own depth recalculation after
                            ' the swap.
                            Case "STAHLLAENGE1", "STEELLENGTH1"
                                Try
                                    Dim value As String = sourceRow(sourceColumn.Caption).ToString
                                    If Len(value) > 0 Then
                                        If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                            newSteelLength1 = value.Replace(".", ",")
                                        Else
                                            newSteelLength1 = value.Replace(",", ".")
                                        End If
                                        sourceRow(sourceColumn.Caption) = newSteelLength1
                                    End If
                                    steelLength1ColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                            Case "STAHLLAENGE2", "STEELLENGTH2"
                                Try
                                    Dim value As String = sourceRow(sourceColumn.Caption).ToString
                                    If Len(value) > 0 Then
                                        If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                            newSteelLength2 = value.Replace(".", ",")
                                        Else
                                            newSteelLength2 = value.Replace(",", ".")
                                        End If
                                        sourceRow(sourceColumn.Caption) = newSteelLength2
                                    End If
                                    steelLength2ColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                            ' The steel depth column name is needed together with the steel length
                            ' column name before the depth can be recomputed.
                            Case "STAHLEINSCHUBTIEFE", "STEELDEPTH"
                                Try
                                    Dim value As String = sourceRow(sourceColumn.Caption).ToString
                                    If Len(value) > 0 Then
                                        If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                            newSteelDepth = value.Replace(".", ",")
                                        Else
                                            newSteelDepth = value.Replace(",", ".")
                                        End If
                                        sourceRow(sourceColumn.Caption) = newSteelDepth
                                    End If
                                    steelDepthColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                            Case "STAHLEINSCHUBTIEFE1", "STEELDEPTH1"
                                Try
                                    Dim value As String = sourceRow(sourceColumn.Caption).ToString
                                    If Len(value) > 0 Then
                                        If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                            newSteelDepth1 = value.Replace(".", ",")
                                        Else
                                            newSteelDepth1 = value.Replace(",", ".")
                                        End If
                                        sourceRow(sourceColumn.Caption) = newSteelDepth1
                                    End If
                                    steelDepth1ColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                            Case "STAHLEINSCHUBTIEFE2", "STEELDEPTH2"
                                Try
                                    Dim value As String = sourceRow(sourceColumn.Caption).ToString
                                    If Len(value) > 0 Then
                                        If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                            newSteelDepth2 = value.Replace(".", ",")
                                        Else
                                            newSteelDepth2 = value.Replace(",", ".")
                                        End If
                                        sourceRow(sourceColumn.Caption) = newSteelDepth2
                                    End If
                                    steelDepth2ColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                            Case "ANGEHRUNG", "ANGLEONCUT"
                                Try
                                    ' The angle and cut-height cases do not check for an empty
                                    ' value. An empty or unparsable value throws on conversion, is
                                    ' ignored and counts as 0; its column name is set first.
                                    angleOnCutColumnName = sourceColumn.Caption
                                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        newAngleOnCut = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        newAngleOnCut = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    sourceRow(sourceColumn.Caption) = newAngleOnCut
                                Catch ex As Exception

                                End Try
                            Case "ABGEHRUNG", "ANGLEOFFCUT"
                                Try
                                    angleOffCutColumnName = sourceColumn.Caption
                                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        newAngleOffCut = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        newAngleOffCut = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    sourceRow(sourceColumn.Caption) = newAngleOffCut
                                Catch ex As Exception

                                End Try
                            ' The ID columns form a second angle pair, which is swapped the same
                            ' way as the plain angles.
                            Case "ANGEHRUNGID", "ANGLEONCUTID"
                                Try
                                    angleOnCutIDColumnName = sourceColumn.Caption
                                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        newAngleOnCutID = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        newAngleOnCutID = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    sourceRow(sourceColumn.Caption) = newAngleOnCutID
                                Catch ex As Exception

                                End Try
                            Case "ABGEHRUNGID", "ANGLEOFFCUTID"
                                Try
                                    angleOffCutIDColumnName = sourceColumn.Caption
                                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        newAngleOffCutID = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        newAngleOffCutID = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    sourceRow(sourceColumn.Caption) = newAngleOffCutID
                                Catch ex As Exception

                                End Try
                            ' The on-cut height column needs its off-cut partner. If the table
                            ' lacks the partner, it is added empty and the scan restarts. On that
                            ' second pass the empty partner fails conversion and stays 0 while
                            ' both names get recorded, so after the swap the on-cut height is 0
                            ' and the off-cut height takes the old on-cut value, e.g. 30.
                            Case "KAPPHOEHEANSCHNITT"
                                Try
                                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        newCutHeightOnCut = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        newCutHeightOnCut = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    sourceRow(sourceColumn.Caption) = newCutHeightOnCut
                                    cutHeightOnCutColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                                Try
                                    ' The partner is added as an attribute column of the whole
                                    ' table, so later rows of the same table find it and do not
                                    ' restart the scan.
                                    If Not sourceTable.Columns.Contains("KappHoeheAbschnitt") Then
                                        Dim column As DataColumn = New DataColumn("KappHoeheAbschnitt")
                                        column.ColumnMapping = MappingType.Attribute
                                        sourceTable.Columns.Add(column)
                                        Continue Do
                                    End If
                                    cutHeightOffCutColumnName = "KappHoeheAbschnitt"
                                Catch ex As Exception

                                End Try
                            ' The English on-cut height column gets the same treatment, with
                            ' CutHeightOffCut as its partner.
                            Case "CUTHEIGHTONCUT"
                                Try
                                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        newCutHeightOnCut = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        newCutHeightOnCut = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    sourceRow(sourceColumn.Caption) = newCutHeightOnCut
                                    cutHeightOnCutColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                                Try
                                    If Not sourceTable.Columns.Contains("CutHeightOffCut") Then
                                        Dim column As DataColumn = New DataColumn("CutHeightOffCut")
                                        column.ColumnMapping = MappingType.Attribute
                                        sourceTable.Columns.Add(column)
                                        Continue Do
                                    End If
                                    cutHeightOffCutColumnName = "CutHeightOffCut"
                                Catch ex As Exception

                                End Try
                            ' The off-cut cases mirror the on-cut ones: each makes sure its on-cut
                            ' partner column exists, adding it and restarting the scan if not.
                            Case "KAPPHOEHEABSCHNITT"
                                Try
                                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        newCutHeightOffCut = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        newCutHeightOffCut = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    sourceRow(sourceColumn.Caption) = newCutHeightOffCut
                                    cutHeightOffCutColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                                Try
                                    If Not sourceTable.Columns.Contains("KappHoeheAnschnitt") Then
                                        Dim column As DataColumn = New DataColumn("KappHoeheAnschnitt")
                                        column.ColumnMapping = MappingType.Attribute
                                        sourceTable.Columns.Add(column)
                                        Continue Do
                                    End If
                                    cutHeightOnCutColumnName = "KappHoeheAnschnitt"
                                Catch ex As Exception

                                End Try
                            Case "CUTHEIGHTOFFCUT"
                                Try
                                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        newCutHeightOffCut = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        newCutHeightOffCut = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    sourceRow(sourceColumn.Caption) = newCutHeightOffCut
                                    cutHeightOffCutColumnName = sourceColumn.Caption
                                Catch ex As Exception

                                End Try
                                Try
                                    If Not sourceTable.Columns.Contains("CutHeightOnCut") Then
                                        Dim column As DataColumn = New DataColumn("CutHeightOnCut")
                                        column.ColumnMapping = MappingType.Attribute
                                        sourceTable.Columns.Add(column)
                                        Continue Do
                                    End If
                                    cutHeightOnCutColumnName = "CutHeightOnCut"
                                Catch ex As Exception

                                End Try
                        End Select
                    Next
                    Exit Do
                Loop
                ' The swap runs only when the requested state differs from the stored one, so
                ' running the file again with the same flag changes nothing. A row stored as 1
                ' with spiegeln 1 is left alone, while a row stored as 1 with spiegeln 0 is
                ' swapped back. The converted values were already written during the scan, whether
                ' or not this block runs.
                If spiegeln <> mirrored Then
                    ' The on-cut angle column receives the off-cut value; the next block does the
                    ' reverse, so each pair trades values. A column whose value could not be parsed
                    ' receives its partner's value, and the partner receives 0.
                    If angleOnCutColumnName <> "" Then
                        sourceRow(angleOnCutColumnName) = newAngleOffCut
                    End If

                    If angleOffCutColumnName <> "" Then
                        sourceRow(angleOffCutColumnName) = newAngleOnCut
                    End If

                    If angleOnCutIDColumnName <> "" Then
                        sourceRow(angleOnCutIDColumnName) = newAngleOffCutID
                    End If

                    If angleOffCutIDColumnName <> "" Then
                        sourceRow(angleOffCutIDColumnName) = newAngleOnCutID
                    End If

                    ' Same swap for the cut heights.
                    If cutHeightOnCutColumnName <> "" Then
                        sourceRow(cutHeightOnCutColumnName) = newCutHeightOffCut
                    End If

                    If cutHeightOffCutColumnName <> "" Then
                        sourceRow(cutHeightOffCutColumnName) = newCutHeightOnCut
                    End If

                    ' The depth is recomputed only when both column names were found and both
                    ' values are positive. The insert is then measured from the other end: with
                    ' length 1000, steel length 600 and depth 50, the steel spans 50 to 650, so
                    ' the new depth is 1000 - 600 - 50 = 350.
                    If steelDepthColumnName <> "" And steelLengthColumnName <> "" And newSteelLength > 0 And newSteelDepth > 0 Then
                        sourceRow(steelDepthColumnName) = pieceLength - newSteelLength - newSteelDepth
                    End If
                    If steelDepth1ColumnName <> "" And steelLength1ColumnName <> "" And newSteelLength1 > 0 And newSteelDepth1 > 0 Then
                        sourceRow(steelDepth1ColumnName) = pieceLength - newSteelLength1 - newSteelDepth1
                    End If
                    If steelDepth2ColumnName <> "" And steelLength2ColumnName <> "" And newSteelLength2 > 0 And newSteelDepth2 > 0 Then
                        sourceRow(steelDepth2ColumnName) = pieceLength - newSteelLength2 - newSteelDepth2
                    End If
                End If

                ' Children are processed for every piece, mirrored or not, because treatment rows
                ' keep their own Mirrored state and decide for themselves. Their positions are
                ' mirrored against the piece length read above.
                For Each children As DataRelation In sourceTable.ChildRelations
                    Dim childTable As String = children.ChildTable.ToString.ToUpper
                    Select Case childTable
                        Case "TREATMENT", "PROFILBEARB", "BOHRUNG", "KREIS", "LANGLOCH", "RECHTECK", "KONTUR", "CONTOUR"
                            Dim changingChildRows() As DataRow = sourceRow.GetChildRows(children.RelationName)
                            mirrorTreatment(changingChildRows, spiegeln, pieceLength)
                        Case "WERKZEUGDATEN", "TOOLDATA"
                            Dim changingChildRows() As DataRow = sourceRow.GetChildRows(children.RelationName)
                            mirrorTooldata(changingChildRows, spiegeln, pieceLength)
                    End Select
                Next
            Next
        Catch ex As Exception
            ' An exception stops the remaining rows of this bar. The error reaches XMLSpiegeln
            ' only through sErr and names the piece number last read.
            sErr = "Error mirror piecedata ! PieceNo: " & teileNr & ControlChars.NewLine & "  " & ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Tool rows themselves are not changed and get no Mirrored column; only their treatment child
    ''' rows are mirrored, against the length of the piece that owns the tool.
    ''' </summary>
    Private Sub mirrorTooldata(ByRef sourceRows() As DataRow, ByVal spiegeln As Short, ByVal pieceLen As Double)
        Try
            If sourceRows.Count = 0 Then
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try
        Try
            Dim sourceTable As DataTable = sourceRows(0).Table
            For Each sourceRow As DataRow In sourceRows
                For Each children As DataRelation In sourceTable.ChildRelations
                    Dim childTable As String = children.ChildTable.ToString.ToUpper
                    Select Case childTable
                        Case "TREATMENT", "PROFILBEARB", "BOHRUNG", "KREIS", "LANGLOCH", "RECHTECK", "KONTUR", "CONTOUR"
                            Dim changingChildRows() As DataRow = sourceRow.GetChildRows(children.RelationName)
                            mirrorTreatment(changingChildRows, spiegeln, pieceLen)
                    End Select
                Next
            Next
        Catch ex As Exception
            sErr = "Error mirror tooldata ! PieceNo: " & teileNr & ControlChars.NewLine & "  " & ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the positions of treatment rows along the piece: a position x becomes pieceLen - x,
    ''' so with length 1000 a hole at 200 moves to 800. Applying the formula again restores 200,
    ''' which lets a row be mirrored back when spiegeln returns to 0.
    ''' </summary>
    Private Sub mirrorTreatment(ByRef sourceRows() As DataRow, ByVal spiegeln As Short, ByVal pieceLen As Double)
        Try
            If sourceRows.Count = 0 Then
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try
        Try
            Dim sourceTable As DataTable = sourceRows(0).Table
            If Not sourceTable.Columns.Contains("Mirrored") Then
                Dim column As DataColumn = New DataColumn("Mirrored")
                column.ColumnMapping = MappingType.Attribute
                sourceTable.Columns.Add(column)
            End If

            For Each sourceRow As DataRow In sourceRows
                Dim mirrored As Short = 0
                Try
                    mirrored = sourceRow("Mirrored")
                Catch ex As Exception
                    mirrored = 0
                End Try

                ' The stored state is written back unchanged, so a missing or unreadable value
                ' becomes 0. The row is set to spiegeln only once a position has actually been
                ' mirrored.
                sourceRow("Mirrored") = mirrored
                Dim xPos As Double = 0
                ' If a table has both XPOS and WERKZPOS columns, both are mirrored, since mirrored
                ' keeps its value from before the loop.
                For Each sourceColumn In sourceTable.Columns
                    Select Case sourceColumn.Caption.ToUpper
                        Case "XPOS", "WERKZPOS"
                            Try
                                Dim value As String = sourceRow(sourceColumn.Caption).ToString
                                If Len(value) > 0 Then
                                    If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                        xPos = sourceRow(sourceColumn.Caption).ToString.Replace(".", ",")
                                    Else
                                        xPos = sourceRow(sourceColumn.Caption).ToString.Replace(",", ".")
                                    End If
                                    If mirrored <> spiegeln Then
                                        If pieceLen > 0 Then
                                            ' Only a mirrored position is written back; an
                                            ' unmirrored position keeps its original text.
                                            sourceRow(sourceColumn.Caption) = pieceLen - xPos
                                            sourceRow("Mirrored") = spiegeln
                                        Else
                                            ' Without a usable piece length the row stays
                                            ' unchanged. The error text is set but the loop goes
                                            ' on, and XMLSpiegeln then rejects the whole file, so
                                            ' no partial result is written.
                                            sErr = "Wrong dataformat! See PieceNo: " & teileNr
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                    End Select
                Next
            Next
        Catch ex As Exception
            sErr = "Error mirror treatment ! PieceNo: " & teileNr & ControlChars.NewLine & "  " & ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Builds an OLE DB connection string for the Jet 4.0 provider; the path is quoted so that
    ''' spaces or semicolons in it do not split the string.
    ''' </summary>
    Friend Function getConnStr(ByVal path As String) As String
        Return "Data Source=" & ControlChars.Quote & path & ControlChars.Quote & ";" & _
            "Provider=" & ControlChars.Quote & "Microsoft.Jet.OLEDB.4.0" & ControlChars.Quote
    End Function

    ''' <summary>
    ''' Writes a copy of an XML file with its table and column names translated from Translate.xml
    ''' in the startup folder; the input file itself is not changed. Any error is swallowed. A
    ''' translation table with no rows aborts the whole copy at the Rows(0) access below, and then
    ''' no copy is written.
    ''' </summary>
    Private Sub renameIt(ByVal file As String)
        Try
            Dim dsIcnc As DataSet
            Dim dsTrans As DataSet
            dsIcnc = New DataSet
            dsTrans = New DataSet
            Dim translateStr As String = Application.StartupPath & "\Translate.xml"
            If Not System.IO.File.Exists(translateStr) Then Exit Sub
            dsTrans.ReadXml(translateStr)
            dsIcnc.ReadXml(file)
            For Each changingTable As DataTable In dsIcnc.Tables
                ' A translation table is matched by the data table's name, and its first row holds
                ' the new names. The column <TableName>_Text gives the table's new name, and each
                ' other column named after a data column gives that column's new name.
                If dsTrans.Tables.Contains(changingTable.TableName) Then
                    Dim changingTransTable As DataTable = dsTrans.Tables(changingTable.TableName)
                    Dim changingRow As DataRow
                    Try
                        If changingTransTable.Columns.Contains(changingTable.TableName & "_Text") Then
                            changingTable.TableName = changingTransTable.Rows(0).Item(changingTable.TableName & "_Text")
                        End If
                    Catch ex As Exception

                    End Try
                    For Each changingColumn As DataColumn In changingTable.Columns
                        Try
                            If changingTransTable.Columns.Contains(changingColumn.ColumnName) Then
                                changingColumn.ColumnName = changingTransTable.Rows(0).Item(changingColumn.ColumnName)
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                    changingRow = changingTransTable.Rows(0)
                    For Each item In changingRow.ItemArray
                        If Not changingTable.Columns.Contains(item) Then
                            Dim newColumn As New DataColumn
                        End If
                    Next
                End If
            Next
            ' The suffix is appended to the full file name, so job.xml gives job.xml.txt, which
            ' contains XML.
            dsIcnc.WriteXml(file & ".txt")
        Catch ex As Exception

        End Try
    End Sub

End Module
