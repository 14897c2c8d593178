' Reads and writes single settings in small XML files, either as an attribute of a named element
' or as the text of a child element under it. The two readers stream the file with XmlReader, stop
' at the first match and return the trimmed text, or "" if nothing matches or anything fails. The
' three writers create a default file when none exists (a declaration, a root element and an empty
' "Attribut" child), then load the whole document, update or add the value, and save it back.
' Element and Key are used as element names and inside XPath paths relative to the root, so they
' must be valid XML names.
Option Strict On
Imports System.IO
Imports System.Xml

Public Class clsXML


    ''' <summary>
    ''' Scans the whole document for the first node named Element at any depth. Its attribute Key is
    ''' returned trimmed. A read or parse exception is swallowed, so the caller gets "" in that case
    ''' too.
    ''' </summary>
    Public Function funXMLAttWertLesen(xmlPath As String, Element As String, Key As String) As String
        Dim reader As XmlReader = Nothing
        Dim Ergebnis As String = ""
        Try
            reader = XmlReader.Create(xmlPath)
            While reader.Read()
                If reader.Name = Element Then
                    If reader.MoveToAttribute(Key) Then
                        Ergebnis = reader.Value.Trim
                    Else
                        Ergebnis = ""
                    End If
                    ' The search ends at the first element with that name, so a later element of
                    ' the same name that does carry the attribute is never reached.
                    Exit While  ' For Break
                End If
            End While
        Catch
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
        Return Ergebnis

    End Function
    Public Sub subXMLAttWertSchreiben(xmlPath As String, Element As String, Key As String, Value As String)
        Dim xmlDocument As New XmlDocument
        Dim objNode As XmlNode
        Dim objElement As XmlNode
        Dim f As New FileInfo(xmlPath)
        Value = Value.Trim
        ' A fresh file already has a "tinRevit" root with an empty "Attribut" child, so writing
        ' with Element "Attribut" succeeds on the first call.
        If Not f.Exists() Then 'Wenn die Datei nicht vorhanden ist.
            xmlDocument.PrependChild(xmlDocument.CreateXmlDeclaration("1.0", "utf-8", "yes"))
            'Das Wurzelelement erstellen.
            objElement = xmlDocument.CreateElement("tinRevit")
            xmlDocument.AppendChild(objElement)
            objNode = xmlDocument.CreateElement("Attribut")
            objElement.AppendChild(objNode)
            xmlDocument.Save(xmlPath)

        End If
        Try
            'XMLテキストの読み込み  Load the Xml file.
            xmlDocument.Load(xmlPath)
            'ルート要素取得  Retrieve the root element.
            objElement = xmlDocument.DocumentElement
            'Berarbeiten bzw. nicht vorhader erstellen
            objNode = objElement.SelectSingleNode(Element & "/@" & Key)
            ' If the attribute is absent it is created on Element. If Element is absent as well,
            ' objNode is Nothing, the Append throws, and the catch shows the message without
            ' saving.
            If objNode Is Nothing Then
                objElement = xmlDocument.DocumentElement
                objNode = objElement.SelectSingleNode(Element)
                'Write the new attribute with the new value.
                Dim newAttrib As XmlAttribute =
                    xmlDocument.CreateAttribute(Key)
                newAttrib.Value = Value
                objNode.Attributes.Append(newAttrib)

            Else
                ' For an attribute node, Value replaces the attribute text.
                objNode.Value = Value
            End If
            xmlDocument.Save(xmlPath)
        Catch
            MsgBox("error code 2011")
        End Try

    End Sub


    ''' <summary>
    ''' Example: with &lt;Attribut&gt;&lt;Breite&gt; 12 &lt;/Breite&gt;&lt;/Attribut&gt;, Element
    ''' "Attribut" and Key "Breite" return "12".
    ''' </summary>
    Public Function funXMLWertLesen(xmlPath As String, Element As String, Key As String) As String
        Dim reader As XmlReader = Nothing
        Dim Ergebnis As String = ""
        Try
            reader = XmlReader.Create(xmlPath)
            While reader.Read()
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        If reader.Name = Element Then
                            ' ReadToDescendant only searches inside the current Element. If Key is
                            ' not found, the reader ends on that element's end tag and the loop
                            ' goes on to later elements named Element.
                            If reader.ReadToDescendant(Key) Then
                                ' Steps onto the first node inside Key, normally its text node,
                                ' whose Value is then returned.
                                reader.Read()
                                Ergebnis = reader.Value.Trim
                                Exit While  ' For Break
                            End If

                        End If
                End Select
            End While
        Catch
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
        Return Ergebnis

    End Function
    Public Sub funXMLWertSchreiben(xmlPath As String, Element As String, Key As String, Value As String)
        Dim xmlDocument As New XmlDocument
        Dim root As XmlNode
        Dim objNode As XmlNode
        Dim f As New FileInfo(xmlPath)
        Value = Value.Trim
        If Not f.Exists() Then 'Wenn die Datei nicht vorhanden ist.

            xmlDocument.PrependChild(xmlDocument.CreateXmlDeclaration("1.0", "utf-8", "yes"))

            'Das Wurzelelement erstellen.
            root = xmlDocument.CreateElement("tinRevit")
            xmlDocument.AppendChild(root)
            objNode = xmlDocument.CreateElement("Attribut")
            root.AppendChild(objNode)
            xmlDocument.Save(xmlPath)

        End If
        Try
            'XMLテキストの読み込み  Load the Xml file.
            xmlDocument.Load(xmlPath)
            'ルート要素取得  Retrieve the root element.

            root = xmlDocument.DocumentElement
            ' "Element/Key" matches only a Key that is a direct child of an Element that is itself
            ' a direct child of the root. The first such node is updated.
            objNode = root.SelectSingleNode(Element & "/" & Key)
            If objNode IsNot Nothing Then
                objNode.InnerText = Value
            Else
                objNode = root.SelectSingleNode(Element)
                ' Element exists but has no Key child, so a new Key child is appended with the
                ' value.
                If objNode IsNot Nothing Then

                    With objNode.AppendChild(xmlDocument.CreateElement(Key))
                        .InnerText = Value
                    End With

                Else
                    ' Neither exists: Element is appended to the root and saved once. Re-selecting
                    ' it then finds this new node, and Key is added to it before the final save.
                    objNode = xmlDocument.CreateElement(Element)
                    root.AppendChild(objNode)
                    xmlDocument.Save(xmlPath)
                    'Bereich und Inhalt hinzufügen
                    objNode = root.SelectSingleNode(Element)
                    With objNode.AppendChild(xmlDocument.CreateElement(Key))
                        .InnerText = Value
                    End With
                End If
            End If
            xmlDocument.Save(xmlPath)
        Catch
            MsgBox("error code 2011")


        End Try

    End Sub
    ''' <summary>
    ''' Same steps as funXMLWertSchreiben. The only difference is that a newly created file gets the
    ''' root "tinPlan1". An existing file keeps whatever root it already has.
    ''' </summary>
    Public Sub funXMLPlanWertSchreiben(xmlPath As String, Element As String, Key As String, Value As String)
        Dim xmlDocument As New XmlDocument
        Dim root As XmlNode
        Dim objNode As XmlNode
        Dim f As New FileInfo(xmlPath)
        Value = Value.Trim
        If Not f.Exists() Then 'Wenn die Datei nicht vorhanden ist.

            xmlDocument.PrependChild(xmlDocument.CreateXmlDeclaration("1.0", "utf-8", "yes"))

            'Das Wurzelelement erstellen.
            root = xmlDocument.CreateElement("tinPlan1")
            xmlDocument.AppendChild(root)
            objNode = xmlDocument.CreateElement("Attribut")
            root.AppendChild(objNode)
            xmlDocument.Save(xmlPath)

        End If
        Try
            'XMLテキストの読み込み  Load the Xml file.
            xmlDocument.Load(xmlPath)
            'ルート要素取得  Retrieve the root element.

            root = xmlDocument.DocumentElement
            objNode = root.SelectSingleNode(Element & "/" & Key)
            If objNode IsNot Nothing Then
                objNode.InnerText = Value
            Else
                objNode = root.SelectSingleNode(Element)
                If objNode IsNot Nothing Then

                    With objNode.AppendChild(xmlDocument.CreateElement(Key))
                        .InnerText = Value
                    End With

                Else
                    objNode = xmlDocument.CreateElement(Element)
                    root.AppendChild(objNode)
                    xmlDocument.Save(xmlPath)
                    'Bereich und Inhalt hinzufügen
                    objNode = root.SelectSingleNode(Element)
                    With objNode.AppendChild(xmlDocument.CreateElement(Key))
                        .InnerText = Value
                    End With
                End If
            End If
            xmlDocument.Save(xmlPath)
        Catch
            MsgBox("error code 2011")


        End Try

    End Sub
End Class
