' Renames tables and columns of an XML data file in place, using a name map read from the
' application's configuration file. loadConfig fills the shared dictionary colRenameAttribute from
' configuration/appConfig/renameAttribute, and creates that structure in the file when it is
' absent. It has to run before XMLRenAttribute; otherwise XMLRenAttribute finds an empty map and
' leaves the file untouched. XMLRenAttribute loads the file into a DataSet, passes it through
' renameColumns and then renameTables, and writes it back. Every stage reports trouble through the
' shared sErr string, and a non-empty sErr makes XMLRenAttribute move the file aside and return 1.
Imports System.IO
Imports System.Data.OleDb
Imports System.Text
Imports System.Xml
Imports System.Configuration

Module modXMLRenAttribute
    Private teileNr As Integer = 0
    Friend flagStop As Boolean = True

    Friend appPath As String
    Private sb As StringBuilder
    Private sErr As String

    ''' <summary>
    ''' Maps upper-cased, trimmed original names to new names. createConfigSection replaces the
    ''' whole instance on each load.
    ''' </summary>
    Private colRenameAttribute As New Dictionary(Of String, String)

    ''' <summary>
    ''' Returns 0 when the file was rewritten or the map is empty, and 1 after any error. File-side
    ''' names match case-insensitively only because the map keys are already upper-cased.
    ''' </summary>
    Public Function XMLRenAttribute(ByVal vOption As Int16, _
                            ByVal fName As String, _
                            ByVal applicationPath As String) As Integer

        Dim ds As DataSet

        appPath = applicationPath
        If appPath = "" Then
            appPath = Application.StartupPath
        End If

        XMLRenAttribute = 0
        ' sErr is module-wide, so it is cleared here; otherwise an earlier call's error would
        ' block this write and trigger the error path.
        sErr = ""


        Try
            'import
            'filename mit Pfad
            If colRenameAttribute.Count > 0 Then
                ds = New DataSet
                ds.ReadXml(fName)

                ' Columns are renamed before tables, and both use the same map, so one entry
                ' renames any table or column with that name. Example: original="name" new="Title"
                ' is stored as key NAME, so a column called Name becomes Title.
                renameColumns(ds)
                renameTables(ds)

                ' The renamed data replaces the source file by a temporary copy, so a failed
                ' write leaves it whole. A failed rename skips the write.
                If sErr = "" Then
                    ds.WriteXml(fName & ".tmp")
                    File.Replace(fName & ".tmp", fName, Nothing)
                End If
            End If

        Catch ex As Exception
            ' Read, write or replace failures end up here, and this message replaces any rename
            ' error already in sErr.
            sErr = "Error load xml !" & ex.ToString
        End Try

        If sErr <> "" Then
            'copy original Datei nebendran

            Try
                If File.Exists(fName) Then
                    ' File.Move throws when the target exists, so an older .er copy is removed
                    ' first. The faulty file is kept as name.er, and nothing remains at the
                    ' original path.
                    If File.Exists(fName & ".er") Then
                        File.Delete(fName & ".er")
                    End If
                    File.Move(fName, fName & ".er")
                End If
            Catch ex As Exception
                ' A failed move is appended to the message rather than hiding the first error.
                sErr = sErr & vbNewLine & ex.ToString
            End Try
            MsgBox(" Error mirror filedata: " & fName & vbNewLine & sErr, MsgBoxStyle.SystemModal)
            XMLRenAttribute = 1
        Else
        End If
    End Function

    Private Sub renameColumns(ByVal ds As DataSet)
        'benötigt .net framework 2.0
        Try
            For Each dt As DataTable In ds.Tables
                ' Failures while walking a table's columns, or the set of tables, are swallowed
                ' without setting sErr.
                Try
                    For Each dc As DataColumn In dt.Columns
                        Try
                            For Each kvp As KeyValuePair(Of String, String) In colRenameAttribute
                                ' A rename that throws, such as one to a name another column of
                                ' the table already has, records sErr, and the loop still tries
                                ' the next column.
                                If dc.ColumnName.ToUpper = kvp.Key Then
                                    dc.ColumnName = kvp.Value
                                End If
                            Next
                        Catch ex As Exception
                            sErr = "Error rename column !" & ex.ToString
                        End Try
                    Next
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub renameTables(ByVal ds As DataSet)
        'benötigt .net framework 2.0
        Try
            For Each dt As DataTable In ds.Tables
                Try
                    For Each kvp As KeyValuePair(Of String, String) In colRenameAttribute
                        ' Uses the same upper-case match as the columns. A failed rename sets
                        ' sErr, and the next table is still tried.
                        If dt.TableName.ToUpper = kvp.Key Then
                            dt.TableName = kvp.Value
                        End If
                    Next
                Catch ex As Exception
                    sErr = "Error rename table !" & ex.ToString
                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Errors are swallowed, so a config that cannot be read yields an empty or partial map, and
    ''' XMLRenAttribute then does nothing.
    ''' </summary>
    Friend Sub loadConfig()
        Try

            'config laden

            createConfigSection("renameAttribute", "original", "new", colRenameAttribute)


        Catch ex As Exception
        End Try
    End Sub

#Region "Konfiguration lesen/schreiben"
    ''' <summary>
    ''' Appends an add element with sKey=vKey and sVal=vVal to the section when no entry with that
    ''' key exists. col is not touched, so the only lasting effect is the element appended to
    ''' xmlDoc.
    ''' </summary>
    Private Sub addKonfigVal(ByVal xmlDoc As XmlDocument, ByVal col As Dictionary(Of String, String), ByVal sSection As String, ByVal sKey As String, ByVal vKey As String, ByVal sVal As String, ByVal vVal As String)
        'add key wenn noch nicht genutzt, sonst get info lesen
        Try
            ' Requires the section node to exist, which createConfigSection ensures beforehand;
            ' without it AppendChild would throw and the error would be swallowed.
            If xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection & "/add[@" & sKey & "='" & vKey & "']") Is Nothing Then
                Dim xmlElm As XmlElement = xmlDoc.CreateElement("add")
                xmlElm.SetAttribute(sKey, vKey)
                xmlElm.SetAttribute(sVal, vVal)

                xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection).AppendChild(xmlElm)
            Else
                vVal = ""
                vVal = xmlDoc.SelectSingleNode("//configuration/appConfig/" & sSection & "/add[@" & sKey & "='" & vKey & "']").Attributes(sVal).Value
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds or completes the appConfig structure in the config file, loads every usable add entry
    ''' of the section into col, and saves the file back.
    ''' </summary>
    Private Sub createConfigSection(ByVal sSection As String, ByVal sKey As String, ByVal sVal As String, ByRef col As Dictionary(Of String, String))
        '        <appConfig>
        '<Section key="key" value="value"/>
        '</appConfig>
        Dim sFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        Try
            ' col is ByRef, so this replaces the caller's dictionary; loading again discards
            ' earlier mappings instead of merging.
            col = New Dictionary(Of String, String)

        Catch ex As Exception

        End Try
        Try
            Dim config As System.Configuration.Configuration = _
              ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
            ' The path from OpenExeConfiguration wins, and the AppDomain path is kept only if that
            ' call fails. A missing file is built from scratch below and saved to this path.
            sFile = config.FilePath
        Catch ex As Exception

        End Try

        Try
            ' make a new XML document for our config file

            Dim xml As New XmlDocument
            ' load the config document
            If File.Exists(sFile) Then xml.Load(sFile)

            ' Each missing level of configuration/appConfig/section is created, so the
            ' SelectSingleNode calls that follow never return Nothing. appConfig is declared as a
            ' section that the configuration system skips; inside appSettings, where an older file
            ' keeps it, it would make the file invalid, so it is moved out from there.
            If xml.SelectSingleNode("//configuration") Is Nothing Then
                Dim xmlElm As XmlElement = xml.CreateElement("configuration")
                xml.AppendChild(xmlElm)
            End If
            If xml.SelectSingleNode("//configuration/configSections") Is Nothing Then
                Dim xmlElm As XmlElement = xml.CreateElement("configSections")
                xml.SelectSingleNode("//configuration").PrependChild(xmlElm)
            End If
            If xml.SelectSingleNode("//configuration/configSections/section[@name='appConfig']") Is Nothing Then
                Dim xmlElm As XmlElement = xml.CreateElement("section")
                xmlElm.SetAttribute("name", "appConfig")
                xmlElm.SetAttribute("type", "System.Configuration.IgnoreSection, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")
                xml.SelectSingleNode("//configuration/configSections").AppendChild(xmlElm)
            End If
            If xml.SelectSingleNode("//configuration/appSettings/appConfig") IsNot Nothing Then
                xml.SelectSingleNode("//configuration").AppendChild(xml.SelectSingleNode("//configuration/appSettings/appConfig"))
            End If
            If xml.SelectSingleNode("//configuration/appConfig") Is Nothing Then
                Dim xmlElm As XmlElement = xml.CreateElement("appConfig")
                xml.SelectSingleNode("//configuration").AppendChild(xmlElm)
            End If

            If xml.SelectSingleNode("//configuration/appConfig/" & sSection) Is Nothing Then
                Dim xmlElm As XmlElement = xml.CreateElement(sSection)
                xml.SelectSingleNode("//configuration/appConfig").AppendChild(xmlElm)
            End If
            Dim selKey As String = ""
            Dim selVal As String = ""
            ' With an empty key and value, this appends <add original="" new=""/> when no such
            ' entry exists. The loop below ignores it because its key is empty.
            addKonfigVal(xml, col, sSection, sKey, selKey, sVal, selVal)

            Try
                Dim xmlElm As XmlElement
                For Each xmlElm In xml.SelectNodes("//configuration/appConfig/" & sSection & "/add")
                    ' Errors on one entry are swallowed, so the remaining entries still load.
                    Try
                        ' Entries missing either attribute are skipped. Keys are upper-cased and
                        ' trimmed, while values are kept as written.
                        If xmlElm.Attributes.GetNamedItem(sKey) Is Nothing Then
                            'kein schlüssel -> next
                            Continue For
                        End If

                        If xmlElm.Attributes.GetNamedItem(sVal) Is Nothing Then
                            Continue For
                        End If

                        selKey = xmlElm.Attributes(sKey).Value
                        selKey = selKey.ToUpper.Trim
                        selVal = xmlElm.Attributes(sVal).Value

                        If selKey <> "" Then
                            ' A repeated key replaces the earlier one, so the last entry wins:
                            ' "Name" and then " name " both become NAME, and the second value is
                            ' kept.
                            If col.ContainsKey(selKey) Then col.Remove(selKey)
                            col.Add(selKey, selVal)
                        End If
                    Catch ex As Exception

                    End Try

                Next
            Catch ex As Exception
            End Try
            ' The file is saved on every load, including any structure just added. The section is
            ' then refreshed so later ConfigurationManager reads see the saved content.
            xml.Save(sFile)
            System.Configuration.ConfigurationManager.RefreshSection("appconfig/" & sSection)

        Catch ex As Exception
        End Try
    End Sub
#End Region
End Module
