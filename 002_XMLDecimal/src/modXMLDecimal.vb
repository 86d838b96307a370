' Normalizes decimal numbers in an XML data file and renames its elements, driven by lists kept in
' the application's config file. loadConfig must run first: it creates or completes the appConfig
' sections in the exe config and fills the rename map and the decimal-attribute map. It then
' splits the decimal-attribute map into exact-name and substring lists, all held in module fields.
' XMLDecimal then loads the file into a DataSet, renames columns and tables, rewrites matching
' values as numbers in the current culture, and writes the result back. If loading or writing
' fails, the source is set aside with an .er suffix.
Imports System.Xml
Imports System.Data
Imports System.Text
Imports System.IO
Imports System.Configuration
Module modXMLDecimal
    Dim teileNr As Integer = 0
    ''' <summary>
    ''' Upper-case attribute name mapped to its compare character from the
    ''' decimalpointcheckForAttribute section; values other than "=" and "*" (such as "off") turn
    ''' the check off for that name.
    ''' </summary>
    Dim colDecimal As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Names a column caption must equal exactly ("=" entries), built by loadConfig.
    ''' </summary>
    Dim colDecimalEq As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Names that need only occur inside a column caption ("*" entries); e.g. LENGTH also selects a
    ''' column named TotalLength.
    ''' </summary>
    Dim colDecimalIn As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Upper-case original name mapped to its new name; the same map serves columns and tables.
    ''' </summary>
    Dim colRenameAttribute As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Default entries written into a section only where the config file lacks them; refilled by
    ''' loadConfig before each section is built.
    ''' </summary>
    Dim colInsert As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Friend appPath As String
    Friend flagStop As Boolean = True
    Private sb As StringBuilder
    ''' <summary>
    ''' Error text of the current XMLDecimal call; any non-empty value sends the call down the
    ''' failure path.
    ''' </summary>
    Private sErr As String
    ''' <summary>
    ''' Returns 0 when the file was read and written back, 1 otherwise.
    ''' </summary>
    Public Function XMLDecimal(ByVal vOption As Short, ByVal fName As String, ByVal applicationPath As String) As Integer
        XMLDecimal = 0 'Success
        Dim ds As DataSet
        sErr = "" 'Init
        appPath = applicationPath
        ' An empty path falls back to the startup folder of the running application.
        If appPath = "" Then appPath = Application.StartupPath
        Try
            'Open filedata
            ds = New DataSet
            ds.ReadXml(fName)
            ' Each transform step swallows its own errors, so a failed rename or check leaves the
            ' data as far as it got without failing the call; only reading, writing and replacing
            ' reach sErr. Renaming runs before the decimal check, so decimal names are matched
            ' against the renamed columns.
            Try
                renameColumns(ds)
            Catch ex As Exception

            End Try
            Try
                renameTables(ds)
            Catch ex As Exception

            End Try
            Try
                checkColumVars(ds)
            Catch ex As Exception

            End Try
            ' Replaces the source file by a temporary copy, so a failed write leaves it whole.
            ds.WriteXml(fName & ".tmp")
            File.Replace(fName & ".tmp", fName, Nothing)
        Catch ex As Exception
            ' The full exception text is kept for the message box below.
            sErr = "Error load xml !" & ex.ToString
        End Try
        If sErr <> "" Then
            Try
                If File.Exists(fName) Then
                    ' File.Move fails when the target exists, so an older .er copy is removed
                    ' first.
                    If System.IO.File.Exists(fName & ".er") Then File.Delete(fName & ".er")
                    File.Move(fName, fName & ".er")
                End If
            Catch ex As Exception
                ' An error while setting the file aside is appended to the first error rather than
                ' replacing it.
                sErr = sErr & vbCrLf & ex.ToString
            End Try
            MsgBox(" Error mirror filedata: " & fName & vbCrLf & sErr, MsgBoxStyle.SystemModal)
            XMLDecimal = 1
        Else
        End If

    End Function
    ''' <summary>
    ''' Skipped entirely when loadConfig found no active names. A column is checked when its
    ''' upper-cased caption equals an "=" name or contains any "*" name; each row is then converted
    ''' on its own, so one bad value leaves the other rows converted.
    ''' </summary>
    Private Sub checkColumVars(ByVal ds As DataSet)
        If colDecimalEq.Count = 0 And colDecimalIn.Count = 0 Then
            Exit Sub
        End If
        Try
            For Each tbl As DataTable In ds.Tables
                For Each col As DataColumn In tbl.Columns
                    Dim bCheck As Boolean = False
                    ' Caption follows ColumnName unless set separately, so renamed columns are
                    ' matched by their new name.
                    Dim sCap As String = col.Caption.ToUpper
                    If colDecimalEq.ContainsKey(sCap) Then bCheck = True
                    For Each sCap1 In colDecimalIn.Keys
                        If sCap.IndexOf(sCap1) >= 0 Then bCheck = True
                    Next
                    If bCheck = True Then
                        For Each row As DataRow In tbl.Rows
                            Try
                                checkVal(row, col.Caption)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Rewrites one cell as a Double parsed with the current culture. Both separators are first
    ''' mapped to the culture's decimal separator, so "12.5" and "12,5" both give 12.5 whether the
    ''' culture uses a comma or a point.
    ''' </summary>
    Private Sub checkVal(ByVal row As DataRow, ByVal cap As String)
        Try
            Dim sVal As String = row.Item(cap).ToString
            Dim val As Double = 0

            ' Empty cells, including DBNull, which gives an empty string, are left untouched.
            If Len(sVal) > 0 Then
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                    val = CDbl(row.Item(cap).ToString.Replace(".", ","))
                Else
                    val = CDbl(row.Item(cap).ToString.Replace(",", "."))
                End If
                ' A value CDbl cannot parse throws before this assignment, so the cell keeps its
                ' text.
                row.Item(cap) = val
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Matching compares the upper-cased current name with the upper-case keys. A renamed column is
    ''' still compared with the remaining entries in the same pass. A rename that clashes with an
    ''' existing column name throws, which skips the remaining entries for that column only.
    ''' </summary>
    Private Sub renameColumns(ByVal ds As DataSet)
        If colRenameAttribute.Count = 0 Then
            Exit Sub
        End If
        Try
            For Each tbl As DataTable In ds.Tables
                Try
                    For Each col As DataColumn In tbl.Columns
                        Try
                            For Each item As KeyValuePair(Of String, String) In colRenameAttribute
                                If col.ColumnName.ToUpper = item.Key Then
                                    col.ColumnName = item.Value
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Uses the same map as renameColumns, so one entry renames tables and columns of that name
    ''' alike; an empty map just makes the loop do nothing.
    ''' </summary>
    Private Sub renameTables(ByVal ds As DataSet)

        Try
            For Each tbl As DataTable In ds.Tables
                Try
                    For Each item As KeyValuePair(Of String, String) In colRenameAttribute
                        If tbl.TableName.ToUpper = item.Key Then
                            tbl.TableName = item.Value
                        End If
                    Next
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Must run before XMLDecimal, since the module's maps start empty. Each section is read after
    ''' its defaults are merged into the config file, so entries already in the file win over the
    ''' built-in defaults.
    ''' </summary>
    Friend Sub loadConfig()
        Try
            Dim sSect As String
            ' The rename section has no defaults, so the shared scratch list is emptied before
            ' use.
            colInsert.Clear()
            sSect = "renameAttribute"
            createConfigSection(sSect, "original", "new", colRenameAttribute, colInsert)
        Catch ex As Exception
        End Try
        Try
            Dim sSect As String
            colInsert.Clear()
            ' Built-in defaults: exact match for the position names, substring match for the
            ' length names, and "off" for the rest, which keeps them listed but unchecked.
            colInsert.Add("XPos", "=")
            colInsert.Add("YPos", "=")
            colInsert.Add("ZPos", "=")
            colInsert.Add("Length", "*")
            colInsert.Add("Laenge", "*")
            colInsert.Add("Gehrung", "off")
            colInsert.Add("Angle", "off")
            colInsert.Add("Hoehe", "off")
            colInsert.Add("Height", "off")
            colInsert.Add("Tiefe", "off")
            colInsert.Add("Depth", "off")
            sSect = "decimalpointcheckForAttribute"
            createConfigSection(sSect, "attributeName", "compareCharacter", colDecimal, colInsert)
        Catch ex As Exception
        End Try
        Try
            ' Rebuilt from scratch on each call, so a reload does not keep names removed from the
            ' config.
            colDecimalEq.Clear()
            colDecimalIn.Clear()
            For Each item As KeyValuePair(Of String, String) In colDecimal
                Dim bDo As Boolean = False
                Dim bEq As Boolean = False
                Dim sOp As String = item.Value
                ' Surrounding spaces in the config value are ignored; e.g. " * " counts as
                ' substring mode, while "off" or any other text drops the name.
                sOp = sOp.Trim
                Select Case sOp
                    Case "*"
                        bEq = False
                        bDo = True
                    Case "="
                        bEq = True
                        bDo = True
                    Case Else
                        bDo = False
                End Select
                If bDo Then
                    If bEq Then
                        colDecimalEq.Add(item.Key, item.Key)
                    Else
                        colDecimalIn.Add(item.Key, item.Key)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Adds an add element with sKey=vKey and the value attribute when the section has no such
    ''' entry. An existing entry is left as it is, so values in the file are never overwritten by
    ''' defaults. An empty value-attribute name routes to the key-only overload.
    ''' </summary>
    Private Sub addKonfigVal(ByVal xmlDoc As XmlDocument, ByVal col As Dictionary(Of String, String), ByVal sSection As String, ByVal sKey As String, ByVal vKey As String, ByVal sVal As String, ByVal vVal As String)
        Dim xmlNode As XmlElement
        Try
            If sVal = "" Then
                addKonfigVal(xmlDoc, col, sSection, sKey, vKey)
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        Try
            If xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection & "/add[@" & sKey & "='" & vKey & "']") Is Nothing Then
                'Neu anlegen
                xmlNode = xmlDoc.CreateElement("add")
                xmlNode.SetAttribute(sKey, vKey)
                xmlNode.SetAttribute(sVal, vVal)
                xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection).AppendChild(xmlNode)
            Else
                vVal = ""
                vVal = xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection & "/add[@" & sKey & "='" & vKey & "']").Attributes(sVal).Value
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Key-only variant for sections whose entries carry no value attribute; it creates the entry
    ''' only when missing.
    ''' </summary>
    Private Sub addKonfigVal(ByVal xmlDoc As XmlDocument, ByVal col As Dictionary(Of String, String), ByVal sSection As String, ByVal sKey As String, ByVal vKey As String)
        Dim xmlNode As XmlElement
        Try
            If xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection & "/add[@" & sKey & "='" & vKey & "']") Is Nothing Then
                'Neu anlegen
                xmlNode = xmlDoc.CreateElement("add")
                xmlNode.SetAttribute(sKey, vKey)
                xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection).AppendChild(xmlNode)
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' col is passed ByRef and replaced by a new dictionary, so the caller's field receives only
    ''' what this call reads.
    ''' </summary>
    Private Sub createConfigSection(ByVal sSection As String, ByVal sKey As String, ByVal sVal As String, ByRef col As Dictionary(Of String, String), ByVal colInsert As Dictionary(Of String, String))
        Dim sFile As String
        sFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        Try
            col = New Dictionary(Of String, String)
        Catch ex As Exception

        End Try
        Try
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
            ' The exe configuration's path overrides the AppDomain path when it opens; a missing
            ' file starts from an empty document below.
            sFile = config.FilePath
        Catch ex As Exception
        End Try

        Try
            Dim xmlDoc As XmlDocument = New XmlDocument
            If File.Exists(sFile) Then
                xmlDoc.Load(sFile)
            End If
            Dim xmlNode As XmlElement
            ' Creates any missing configuration, appConfig or section nodes, so a missing or empty
            ' config file still ends up with a full section. appConfig is declared as a section
            ' that the configuration system skips; inside appSettings, where an older file keeps
            ' it, it would make the file invalid, so it is moved out from there.
            If xmlDoc.SelectSingleNode("//configuration") Is Nothing Then
                xmlNode = xmlDoc.CreateElement("configuration")
                xmlDoc.AppendChild(xmlNode)
            End If
            If xmlDoc.SelectSingleNode("//configuration/configSections") Is Nothing Then
                xmlNode = xmlDoc.CreateElement("configSections")
                xmlDoc.SelectSingleNode("//configuration").PrependChild(xmlNode)
            End If
            If xmlDoc.SelectSingleNode("//configuration/configSections/section[@name='appConfig']") Is Nothing Then
                xmlNode = xmlDoc.CreateElement("section")
                xmlNode.SetAttribute("name", "appConfig")
                xmlNode.SetAttribute("type", "System.Configuration.IgnoreSection, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")
                xmlDoc.SelectSingleNode("//configuration/configSections").AppendChild(xmlNode)
            End If
            If xmlDoc.SelectSingleNode("//configuration/appSettings/appConfig") IsNot Nothing Then
                xmlDoc.SelectSingleNode("//configuration").AppendChild(xmlDoc.SelectSingleNode("//configuration/appSettings/appConfig"))
            End If
            If xmlDoc.SelectSingleNode("//configuration/appConfig") Is Nothing Then
                xmlNode = xmlDoc.CreateElement("appConfig")
                xmlDoc.SelectSingleNode("//configuration").AppendChild(xmlNode)
            End If
            If xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection) Is Nothing Then
                xmlNode = xmlDoc.CreateElement(sSection)
                xmlDoc.SelectSingleNode("//configuration/appConfig").AppendChild(xmlNode)
            End If
            Dim vKey As String
            Dim vVal As String
            ' Defaults are merged first, so the read loop below sees them together with the file's
            ' own entries.
            If colInsert.Count > 0 Then
                For Each item As KeyValuePair(Of String, String) In colInsert
                    Try
                        vKey = item.Key
                        vVal = item.Value
                        addKonfigVal(xmlDoc, col, sSection, sKey, vKey, sVal, vVal)
                    Catch ex As Exception
                    End Try
                Next
            End If
            vKey = ""
            vVal = ""
            ' Also ensures an entry with an empty key and value exists, which the read loop skips
            ' because its key is empty.
            addKonfigVal(xmlDoc, col, sSection, sKey, vKey, sVal, vVal)
            Try
                ' Entries lacking the key attribute, or the value attribute when one is named, are
                ' ignored. Keys are upper-cased and trimmed, and a later entry with the same key
                ' replaces an earlier one. For example, XPos "=" followed by xpos "*" leaves XPOS
                ' mapped to "*". Without a value-attribute name, each key maps to itself.
                For Each elem As XmlElement In xmlDoc.SelectNodes("//configuration/appConfig/" & sSection & "/add")
                    Try
                        If elem.Attributes.GetNamedItem(sKey) Is Nothing Then
                            Continue For
                        End If
                        If sVal <> "" Then
                            If elem.Attributes.GetNamedItem(sVal) Is Nothing Then
                                Continue For
                            End If
                        End If
                        vKey = elem.Attributes(sKey).Value
                        vKey = vKey.ToUpper.Trim
                        If sVal <> "" Then
                            vVal = elem.Attributes(sVal).Value
                            If vKey <> "" Then
                                If col.ContainsKey(vKey) Then col.Remove(vKey)
                                col.Add(vKey, vVal)
                            End If
                        Else
                            If vKey <> "" Then
                                If col.ContainsKey(vKey) Then col.Remove(vKey)
                                col.Add(vKey, vKey)
                            End If
                        End If

                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception

            End Try
            ' Saved even when nothing was added, so a missing config file is created here.
            xmlDoc.Save(sFile)
            ConfigurationManager.RefreshSection("appconfig/" & sSection)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Adds an appSettings entry named DecimalAttribute plus the name, with the name as its value,
    ''' and saves only when that entry is absent.
    ''' </summary>
    Private Sub insDecAtt(ByVal cnf As System.Configuration.Configuration, ByVal att As String)
        Try
            Dim cs As KeyValueConfigurationElement = Nothing
            cs = cnf.AppSettings.Settings("DecimalAttribute" & att)
            If cs Is Nothing Then
                cnf.AppSettings.Settings.Add("DecimalAttribute" & att, att)
                'Immer speichern
                cnf.Save()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Module
