' Stand-in for the host's library (UCClient): not the host's own code. See README.md.
' dbPacket wraps an XML element. Paths are split on "\" and matched without regard to case;
' "#n" is the n-th child element. Names that are not valid XML names are encoded.
Imports Newtonsoft.Json.Linq

Namespace UCClient

    Public Class dbPacket
        Protected m_Element As XmlElement

        Public Sub New()
            Me.New("Packet")
        End Sub

        Public Sub New(sName As String)
            Dim xDoc As New XmlDocument
            m_Element = xDoc.CreateElement(XmlConvert.EncodeLocalName(If(Len(sName) > 0, sName, "Packet")))
            xDoc.AppendChild(m_Element)
        End Sub

        ''' <summary>New dbPacket("", "Refresh=1"): values given as key=value pairs joined by "&amp;".</summary>
        Public Sub New(sName As String, sValues As String)
            Me.New(sName)
            For Each sPair As String In Split(sValues, "&")
                If InStr(sPair, "=") > 0 Then Value(Left(sPair, InStr(sPair, "=") - 1)) = Mid(sPair, InStr(sPair, "=") + 1)
            Next
        End Sub

        ''' <summary>Wraps an element as it is; Nothing gives a packet that is not Valid.</summary>
        Public Sub New(xElement As XmlElement)
            m_Element = xElement
        End Sub

        Public ReadOnly Property Element As XmlElement
            Get
                Return m_Element
            End Get
        End Property

        Public ReadOnly Property Valid As Boolean
            Get
                Return m_Element IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Id As String
            Get
                Return Value("Id")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                If m_Element Is Nothing Then Return 0
                Return m_Element.ChildNodes.OfType(Of XmlElement).Count()
            End Get
        End Property

        Public ReadOnly Property InnerText As String
            Get
                If m_Element Is Nothing Then Return ""
                Return m_Element.InnerText
            End Get
        End Property

        Public ReadOnly Property OuterXml As String
            Get
                If m_Element Is Nothing Then Return ""
                Return m_Element.OuterXml
            End Get
        End Property

        Private Shared Function FindChild(xParent As XmlElement, sSegment As String) As XmlElement
            Dim xChildren = xParent.ChildNodes.OfType(Of XmlElement)()
            If Left(sSegment, 1) = "#" AndAlso IsNumeric(Mid(sSegment, 2)) Then
                Return xChildren.ElementAtOrDefault(CInt(Mid(sSegment, 2)) - 1)
            End If
            Dim sName As String = XmlConvert.EncodeLocalName(sSegment)
            Return xChildren.FirstOrDefault(Function(x) String.Equals(x.LocalName, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The element at the path, made where it is missing when bCreate is set.</summary>
        Protected Function FindElement(sPath As String, bCreate As Boolean) As XmlElement
            Dim xElement As XmlElement = m_Element
            If xElement Is Nothing Then Return Nothing
            For Each sSegment As String In Split(sPath, "\")
                If Len(sSegment) = 0 Then Continue For
                Dim xChild As XmlElement = FindChild(xElement, sSegment)
                If xChild Is Nothing Then
                    If Not bCreate OrElse Left(sSegment, 1) = "#" Then Return Nothing
                    xChild = xElement.OwnerDocument.CreateElement(XmlConvert.EncodeLocalName(sSegment))
                    xElement.AppendChild(xChild)
                End If
                xElement = xChild
            Next
            Return xElement
        End Function

        Private Shared Function ToText(oValue As Object) As String
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
            If TypeOf oValue Is Date Then Return Format(oValue, "yyyy-MM-dd HH:mm:ss")
            Return CStr(oValue)
        End Function

        ''' <summary>
        ''' The text at the path, or the default where there is none. A set makes the elements it
        ''' lacks; its second argument changes nothing there.
        ''' </summary>
        Default Public Property Value(sPath As String, Optional oDefault As Object = "") As String
            Get
                Dim xElement As XmlElement = FindElement(sPath, False)
                If xElement Is Nothing Then
                    If oDefault Is Nothing Then Return Nothing
                    Return ToText(oDefault)
                End If
                Return xElement.InnerText
            End Get
            Set(value As String)
                Dim xElement As XmlElement = FindElement(sPath, True)
                If xElement IsNot Nothing Then xElement.InnerText = ToText(value)
            End Set
        End Property

        Public Function HasValue(sPath As String) As Boolean
            Dim xElement As XmlElement = FindElement(sPath, False)
            Return xElement IsNot Nothing AndAlso Len(xElement.InnerText) > 0
        End Function

        Public Function HasSubPacket(sPath As String) As Boolean
            Return FindElement(sPath, False) IsNot Nothing
        End Function

        ''' <summary>
        ''' Reads the packet at the path (made where missing unless bCreate is False, which gives a
        ''' packet that is not Valid), or puts a copy of a packet there under the path's last name.
        ''' </summary>
        Public Property SubPacket(sPath As String, Optional bCreate As Boolean = True) As dbPacket
            Get
                Return New dbPacket(FindElement(sPath, bCreate))
            End Get
            Set(value As dbPacket)
                Dim xOld As XmlElement = FindElement(sPath, True)
                If xOld Is Nothing Then Exit Property
                xOld.ParentNode.ReplaceChild(CopyOf(value, xOld.OwnerDocument, xOld.Name), xOld)
            End Set
        End Property

        ''' <summary>A copy of the packet's element in a document, under another name.</summary>
        Private Shared Function CopyOf(xPacket As dbPacket, xDoc As XmlDocument, sName As String) As XmlElement
            Dim xNew As XmlElement = xDoc.CreateElement(sName)
            If xPacket Is Nothing OrElse Not xPacket.Valid Then Return xNew
            For Each xAttribute As XmlAttribute In xPacket.m_Element.Attributes
                xNew.Attributes.Append(CType(xDoc.ImportNode(xAttribute, True), XmlAttribute))
            Next
            For Each xNode As XmlNode In xPacket.m_Element.ChildNodes
                xNew.AppendChild(xDoc.ImportNode(xNode, True))
            Next
            Return xNew
        End Function

        ''' <summary>The child packets, or only those with the given name.</summary>
        Public Function SubPackets(Optional sName As String = "") As List(Of dbPacket)
            Dim xList As New List(Of dbPacket)
            If m_Element Is Nothing Then Return xList
            For Each xChild As XmlElement In m_Element.ChildNodes.OfType(Of XmlElement)()
                If Len(sName) = 0 OrElse String.Equals(xChild.LocalName, XmlConvert.EncodeLocalName(sName), StringComparison.OrdinalIgnoreCase) Then
                    xList.Add(New dbPacket(xChild))
                End If
            Next
            Return xList
        End Function

        Public Sub Remove(sPath As String)
            Dim xElement As XmlElement = FindElement(sPath, False)
            If xElement IsNot Nothing AndAlso xElement IsNot m_Element Then xElement.ParentNode.RemoveChild(xElement)
        End Sub

        ''' <summary>Adds a copy of the packet as the last child.</summary>
        Public Sub Append(xPacket As dbPacket)
            If m_Element Is Nothing OrElse xPacket Is Nothing OrElse Not xPacket.Valid Then Exit Sub
            m_Element.AppendChild(m_Element.OwnerDocument.ImportNode(xPacket.m_Element, True))
        End Sub

        ''' <summary>
        ''' Writes every value of the packet into this one, sub-packet by sub-packet; values of the
        ''' packet win. With bReplace, what this packet held is dropped first.
        ''' </summary>
        Public Sub Merge(xPacket As dbPacket, bReplace As Boolean)
            If m_Element Is Nothing OrElse xPacket Is Nothing OrElse Not xPacket.Valid Then Exit Sub
            If bReplace Then m_Element.RemoveAll()
            For Each xChild As XmlElement In xPacket.m_Element.ChildNodes.OfType(Of XmlElement)()
                Dim xTarget As New dbPacket(FindElement(xChild.LocalName, True))
                If xChild.ChildNodes.OfType(Of XmlElement).Any() Then
                    xTarget.Merge(New dbPacket(xChild), False)
                Else
                    xTarget.m_Element.InnerText = xChild.InnerText
                End If
            Next
        End Sub

        ''' <summary>A deep copy in a document of its own; a name other than "" renames it.</summary>
        Public Function Clone(Optional sNewName As String = "") As dbPacket
            If m_Element Is Nothing Then Return New dbPacket(CType(Nothing, XmlElement))
            Dim xDoc As New XmlDocument
            xDoc.AppendChild(CopyOf(Me, xDoc, If(Len(sNewName) > 0, XmlConvert.EncodeLocalName(sNewName), m_Element.Name)))
            Return New dbPacket(xDoc.DocumentElement)
        End Function

        ''' <summary>Orders the children by the text of one of their values.</summary>
        Public Sub Sort(sField As String, bAscending As Boolean)
            If m_Element Is Nothing Then Exit Sub
            Dim xChildren = SubPackets().OrderBy(Function(x) x.Value(sField), StringComparer.CurrentCultureIgnoreCase).ToList()
            If Not bAscending Then xChildren.Reverse()
            For Each xChild As dbPacket In xChildren
                m_Element.AppendChild(xChild.m_Element)
            Next
        End Sub

        Public Function Attribute(sName As String) As String
            If m_Element Is Nothing Then Return ""
            Return m_Element.GetAttribute(sName)
        End Function

        Public Function DebugOutput() As String
            If m_Element Is Nothing Then Return "(not valid)"
            Dim xDoc As XDocument = XDocument.Parse(m_Element.OuterXml)
            Return xDoc.ToString()
        End Function

        ''' <summary>The values as a JSON object, the root left out; a packet without values gives "".</summary>
        Public Function ToJson(Optional sRoot As String = "") As String
            If Count = 0 Then Return ""
            Dim jObject As JObject = ToJObject(m_Element)
            If Len(sRoot) > 0 Then jObject = New JObject(New JProperty(sRoot, jObject))
            Return jObject.ToString(Newtonsoft.Json.Formatting.None)
        End Function

        Private Shared Function ToJObject(xElement As XmlElement) As JObject
            Dim jObject As New JObject
            For Each xChild As XmlElement In xElement.ChildNodes.OfType(Of XmlElement)()
                If xChild.ChildNodes.OfType(Of XmlElement).Any() Then
                    jObject(XmlConvert.DecodeName(xChild.LocalName)) = ToJObject(xChild)
                Else
                    jObject(XmlConvert.DecodeName(xChild.LocalName)) = xChild.InnerText
                End If
            Next
            Return jObject
        End Function

        ''' <summary>
        ''' Reads JSON; the items of an array become children named after the array with 1, 2, …
        ''' appended. Text that is not JSON gives an empty packet.
        ''' </summary>
        Public Shared Function FromJson(sJson As String) As dbPacket
            Dim xPacket As New dbPacket("Packet")
            Dim jToken As JToken = Nothing
            Try
                jToken = JToken.Parse(sJson)
            Catch ex As Exception
                Return xPacket
            End Try
            AddJson(xPacket, jToken)
            Return xPacket
        End Function

        Private Shared Sub AddJson(xPacket As dbPacket, jToken As JToken)
            If TypeOf jToken Is JObject Then
                For Each jProperty As JProperty In CType(jToken, JObject).Properties()
                    If TypeOf jProperty.Value Is JArray Then
                        Dim i As Integer = 0
                        For Each jItem As JToken In CType(jProperty.Value, JArray)
                            i += 1
                            AddJson(xPacket.SubPacket(jProperty.Name & i), jItem)
                        Next
                    Else
                        AddJson(xPacket.SubPacket(jProperty.Name), jProperty.Value)
                    End If
                Next
            ElseIf jToken.Type <> JTokenType.Null Then
                xPacket.m_Element.InnerText = jToken.ToString()
            End If
        End Sub
    End Class

End Namespace
