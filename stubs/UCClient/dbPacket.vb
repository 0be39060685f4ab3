' Stand-in for the host's library UCClient: the packet types devUC calls, written from its calls.
Namespace UCClient

    ''' <summary>
    ''' A named XML element with child values and sub-packets. Names compare without case. Paths are
    ''' A\B\C; #n is the n-th child (1-based), !id the child whose Id is id, and a leading \ starts
    ''' at the root.
    ''' </summary>
    Public Class dbPacket
        Protected Friend m_Element As XmlElement
        Private m_Valid As Boolean = True
        Public ToStringName As String = ""

        Public Sub New()
            Me.New("Packet")
        End Sub

        Public Sub New(ByVal sName As String)
            m_Element = New XmlDocument().CreateElement(EncodeName(sName))
        End Sub

        Public Sub New(ByVal sName As String, ByVal sValues As String)
            Me.New(sName)
            AppendValues(sValues)
        End Sub

        Friend Sub New(ByVal Element As XmlElement)
            m_Element = Element
        End Sub

        ''' <summary>A packet that stands for something missing: reads give their defaults.</summary>
        Friend Shared Function Invalid() As dbPacket
            Dim p As New dbPacket("Packet")
            p.m_Valid = False
            Return p
        End Function

        ''' <summary>Copies the contents of another packet into this new one, keeping this name.</summary>
        Protected Sub CopyFrom(ByVal Source As dbPacket)
            If Source Is Nothing Then Exit Sub
            For Each n As XmlNode In Source.m_Element.ChildNodes
                m_Element.AppendChild(m_Element.OwnerDocument.ImportNode(n, True))
            Next
        End Sub

        Friend ReadOnly Property Element() As XmlElement
            Get
                Return m_Element
            End Get
        End Property

        Public ReadOnly Property Valid() As Boolean
            Get
                Return m_Valid
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return XmlConvert.DecodeName(m_Element.LocalName)
            End Get
        End Property

        Friend Shared Function EncodeName(ByVal sName As String) As String
            If Len(sName) = 0 Then sName = "Packet"
            Return XmlConvert.EncodeLocalName(sName)
        End Function

        Friend Shared Function Children(ByVal e As XmlElement) As List(Of XmlElement)
            Return e.ChildNodes.OfType(Of XmlElement)().ToList()
        End Function

        Friend Shared Function IsLeaf(ByVal e As XmlElement) As Boolean
            Return Not e.ChildNodes.OfType(Of XmlElement)().Any()
        End Function

        ''' <summary>The child element for one path step, or Nothing.</summary>
        Private Shared Function FindChild(ByVal e As XmlElement, ByVal sStep As String) As XmlElement
            If sStep.StartsWith("#") AndAlso IsNumeric(sStep.Substring(1)) Then
                Dim i As Integer = CInt(sStep.Substring(1))
                Dim kids = Children(e)
                If i >= 1 AndAlso i <= kids.Count Then Return kids(i - 1)
                Return Nothing
            End If
            If sStep.StartsWith("!") Then
                Dim sId As String = sStep.Substring(1)
                For Each c In Children(e)
                    If String.Equals(New dbPacket(c).Id, sId, StringComparison.OrdinalIgnoreCase) Then Return c
                Next
                Return Nothing
            End If
            Dim sName As String = EncodeName(sStep)
            For Each c In Children(e)
                If String.Equals(c.LocalName, sName, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Private Function Locate(ByVal sPath As String, ByVal bCreate As Boolean) As XmlElement
            Dim e As XmlElement = m_Element
            If sPath Is Nothing Then sPath = ""
            If sPath.StartsWith("\") Then
                While TypeOf e.ParentNode Is XmlElement
                    e = DirectCast(e.ParentNode, XmlElement)
                End While
            End If
            For Each sStep As String In sPath.Split("\"c)
                If Len(sStep) = 0 Then Continue For
                Dim c As XmlElement = FindChild(e, sStep)
                If c Is Nothing Then
                    If Not bCreate Then Return Nothing
                    If sStep.StartsWith("!") Then
                        c = e.OwnerDocument.CreateElement("Entity")
                        e.AppendChild(c)
                        Dim NewRow As New dbPacket(c)
                        NewRow.Id = sStep.Substring(1)
                    Else
                        c = e.OwnerDocument.CreateElement(EncodeName(sStep))
                        e.AppendChild(c)
                    End If
                End If
                e = c
            Next
            Return e
        End Function

        Friend Shared Function ToText(ByVal Value As Object) As String
            If Value Is Nothing Then Return ""
            If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
            If TypeOf Value Is dbPacket Then Return Value.ToString()
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A stored text in the type of the default it is read with.</summary>
        Friend Shared Function AsType(ByVal sText As String, ByVal DefaultValue As Object) As Object
            If DefaultValue Is Nothing OrElse TypeOf DefaultValue Is String Then Return sText
            If TypeOf DefaultValue Is Boolean Then Return Common.IsTrue(sText)
            If TypeOf DefaultValue Is Date Then
                Dim d As Date
                If Date.TryParse(sText, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
                Return DefaultValue
            End If
            Return Conversion.CTypeDynamic(Val(sText), DefaultValue.GetType)
        End Function

        Default Public Property Value(ByVal sPath As String) As Object
            Get
                Return Value(sPath, "")
            End Get
            Set(ByVal NewValue As Object)
                Locate(sPath, True).InnerText = ToText(NewValue)
            End Set
        End Property

        ''' <summary>
        ''' A missing value gives the default, and a Nothing default an empty text as VB reads a
        ''' Nothing string; a present one comes back in the default's type.
        ''' </summary>
        Default Public Property Value(ByVal sPath As String, ByVal DefaultValue As Object) As Object
            Get
                Dim e As XmlElement = Locate(sPath, False)
                If e Is Nothing Then Return If(DefaultValue, "")
                Return AsType(e.InnerText, DefaultValue)
            End Get
            Set(ByVal NewValue As Object)
                ' Written with a Nothing default, an empty value (as a missing one reads) stays missing.
                If DefaultValue Is Nothing AndAlso Len(ToText(NewValue)) = 0 Then
                    Dim e As XmlElement = Locate(sPath, False)
                    If e IsNot Nothing AndAlso IsLeaf(e) Then e.ParentNode.RemoveChild(e)
                    Exit Property
                End If
                Value(sPath) = NewValue
            End Set
        End Property

        Public Property Id() As String
            Get
                Return CStr(Value("Id"))
            End Get
            Set(ByVal NewValue As String)
                Value("Id") = NewValue
            End Set
        End Property

        Public Property SubPacket(ByVal sPath As String, Optional ByVal bCreate As Boolean = True) As dbPacket
            Get
                Dim e As XmlElement = Locate(sPath, bCreate)
                If e Is Nothing Then Return Invalid()
                Return New dbPacket(e)
            End Get
            Set(ByVal NewValue As dbPacket)
                If NewValue Is Nothing Then
                    Dim old As XmlElement = Locate(sPath, False)
                    If old IsNot Nothing Then old.ParentNode.RemoveChild(old)
                    Exit Property
                End If
                Dim e As XmlElement = Locate(sPath, True)
                Dim copy As XmlElement = DirectCast(e.OwnerDocument.ImportNode(NewValue.m_Element, True), XmlElement)
                e.RemoveAll()
                For Each a As XmlAttribute In copy.Attributes
                    e.SetAttribute(a.Name, a.Value)
                Next
                For Each n As XmlNode In copy.ChildNodes.Cast(Of XmlNode).ToList()
                    e.AppendChild(n)
                Next
            End Set
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Children(m_Element).Count
            End Get
        End Property

        Public ReadOnly Property SubPackets() As List(Of dbPacket)
            Get
                Return Children(m_Element).Select(Function(c) New dbPacket(c)).ToList()
            End Get
        End Property

        Public Function HasValue(ByVal sPath As String) As Boolean
            Dim e As XmlElement = Locate(sPath, False)
            Return e IsNot Nothing AndAlso IsLeaf(e)
        End Function

        Public Function HasSubPacket(ByVal sPath As String) As Boolean
            Return Locate(sPath, False) IsNot Nothing
        End Function

        ''' <summary>Adds a copy of a packet as the last child.</summary>
        Public Function Append(ByVal Packet As dbPacket) As dbPacket
            Dim e As XmlElement = DirectCast(m_Element.OwnerDocument.ImportNode(Packet.m_Element, True), XmlElement)
            m_Element.AppendChild(e)
            Return New dbPacket(e)
        End Function

        ''' <summary>Adds a term even where the name exists already.</summary>
        Public Sub Add(ByVal sPath As String, ByVal NewValue As Object)
            Dim iCut As Integer = InStrRev(sPath, "\")
            Dim Parent As XmlElement = If(iCut > 0, Locate(Left(sPath, iCut - 1), True), m_Element)
            Dim e As XmlElement = m_Element.OwnerDocument.CreateElement(EncodeName(Mid(sPath, iCut + 1)))
            e.InnerText = ToText(NewValue)
            Parent.AppendChild(e)
        End Sub

        ''' <summary>Adds terms from "k=v,k=v"; a pair splits at its first "=".</summary>
        Public Sub AppendValues(ByVal sValues As String)
            If Len(sValues) = 0 Then Exit Sub
            For Each sPair As String In sValues.Split(","c)
                If Len(Trim(sPair)) = 0 Then Continue For
                Dim i As Integer = InStr(sPair, "=")
                If i = 0 Then
                    Add(Trim(sPair), "")
                Else
                    Add(Trim(Left(sPair, i - 1)), Mid(sPair, i + 1))
                End If
            Next
        End Sub

        Public Sub Remove(ByVal sName As String)
            For Each c In Children(m_Element)
                If String.Equals(c.LocalName, EncodeName(sName), StringComparison.OrdinalIgnoreCase) Then m_Element.RemoveChild(c)
            Next
        End Sub

        Public Sub Remove(ByVal Packet As dbPacket)
            If Packet IsNot Nothing AndAlso Packet.m_Element.ParentNode Is m_Element Then m_Element.RemoveChild(Packet.m_Element)
        End Sub

        Public Sub Rename(ByVal sName As String)
            Dim e As XmlElement = m_Element.OwnerDocument.CreateElement(EncodeName(sName))
            For Each a As XmlAttribute In m_Element.Attributes
                e.SetAttribute(a.Name, a.Value)
            Next
            For Each n As XmlNode In m_Element.ChildNodes.Cast(Of XmlNode).ToList()
                e.AppendChild(n)
            Next
            If m_Element.ParentNode IsNot Nothing Then m_Element.ParentNode.ReplaceChild(e, m_Element)
            m_Element = e
        End Sub

        Public Function Clone(Optional ByVal sName As String = "") As dbPacket
            Dim p As New dbPacket(DirectCast(New XmlDocument().ImportNode(m_Element, True), XmlElement))
            p.ToStringName = ToStringName
            If Len(sName) > 0 Then p.Rename(sName)
            Return p
        End Function

        ''' <summary>Writes every value of another packet into this one, sub-packets by name.</summary>
        Public Sub Merge(ByVal Other As dbPacket)
            If Other Is Nothing Then Exit Sub
            MergeInto(m_Element, Other.m_Element)
        End Sub

        Private Shared Sub MergeInto(ByVal Target As XmlElement, ByVal Source As XmlElement)
            For Each c In Children(Source)
                Dim t As XmlElement = FindChild(Target, XmlConvert.DecodeName(c.LocalName))
                If t Is Nothing Then
                    Target.AppendChild(Target.OwnerDocument.ImportNode(c, True))
                ElseIf IsLeaf(c) Then
                    t.InnerText = c.InnerText
                Else
                    MergeInto(t, c)
                End If
            Next
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is dbPacket AndAlso DirectCast(obj, dbPacket).OuterXml = OuterXml
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return OuterXml.GetHashCode()
        End Function

        Public ReadOnly Property OuterXml() As String
            Get
                Return m_Element.OuterXml
            End Get
        End Property

        Public ReadOnly Property InnerText() As String
            Get
                Return m_Element.InnerText
            End Get
        End Property

        Public Property Attribute(ByVal sName As String) As String
            Get
                Return m_Element.GetAttribute(sName)
            End Get
            Set(ByVal NewValue As String)
                m_Element.SetAttribute(sName, NewValue)
            End Set
        End Property

        Public Function XmlElement(ByVal sPath As String) As XmlElement
            Return Locate(sPath, False)
        End Function

        Public Function DebugOutput(Optional ByVal sIndent As String = "") As String
            Dim sb As New Text.StringBuilder
            Using w As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.Indent = True, .IndentChars = "  ", .OmitXmlDeclaration = True})
                m_Element.WriteTo(w)
            End Using
            Return sIndent & sb.ToString().Replace(vbLf, vbLf & sIndent)
        End Function

        Public Overrides Function ToString() As String
            If Len(ToStringName) > 0 Then Return CStr(Value(ToStringName))
            Return InnerText
        End Function
    End Class

    Public Class dbFilter
        Inherits dbPacket
        Public Sub New()
            MyBase.New("Filter")
        End Sub
        Public Sub New(ByVal sValues As String)
            MyBase.New("Filter", sValues)
        End Sub
        Public Sub New(ByVal sName As String, ByVal FilterValue As Object)
            MyBase.New("Filter")
            Add(sName, FilterValue)
        End Sub
        Public Sub New(ByVal Packet As dbPacket)
            MyBase.New("Filter")
            CopyFrom(Packet)
        End Sub
    End Class

    Public Class dbValues
        Inherits dbPacket
        Public Sub New()
            MyBase.New("Values")
        End Sub
        Public Sub New(ByVal sValues As String)
            MyBase.New("Values", sValues)
        End Sub
        Public Shared Widening Operator CType(ByVal Element As XmlElement) As dbValues
            Dim v As New dbValues
            v.CopyFrom(New dbPacket(Element))
            Return v
        End Operator
    End Class

    ''' <summary>Field names as terms; a term with text is an SQL expression.</summary>
    Public Class dbFields
        Inherits dbPacket
        Public Sub New(ByVal sFields As String)
            MyBase.New("Fields", sFields)
        End Sub
    End Class

    ''' <summary>Options: "Name" alone means Name=1.</summary>
    Public Class dbOptions
        Inherits dbPacket
        Public Sub New(ByVal sOptions As String)
            MyBase.New("Options")
            For Each sOption As String In sOptions.Split(","c)
                If Len(Trim(sOption)) = 0 Then Continue For
                If InStr(sOption, "=") = 0 Then sOption &= "=1"
                AppendValues(sOption)
            Next
        End Sub
    End Class

    ''' <summary>One sort term: the field name, with 1 for descending.</summary>
    Public Class dbSorts
        Inherits dbPacket
        Public Sub New(ByVal sField As String, Optional ByVal bDescending As Boolean = False)
            MyBase.New("Sorts")
            Add(sField, If(bDescending, "1", "0"))
        End Sub
    End Class

    Public Class dbEvents
        Inherits dbPacket
        Public Sub New(ByVal sEvents As String)
            MyBase.New("Events", sEvents)
        End Sub
    End Class

    Public Class dbRow
        Inherits dbPacket
        Friend Sub New(ByVal Element As XmlElement)
            MyBase.New(Element)
        End Sub
    End Class

    ''' <summary>A packet of one server row, kept current by the server while it lives.</summary>
    Public Class Entity
        Inherits dbPacket
        Implements IDisposable
        Public Event Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)
        Friend Disposed As Boolean = False
        Friend ReadOnly Table As String

        Friend Sub New(ByVal sTable As String, ByVal Row As dbPacket)
            MyBase.New("Entity")
            Table = sTable
            CopyFrom(Row)
        End Sub

        Friend Sub RaiseUpdated(ByVal sChanges As String)
            RaiseEvent Updated(Id, Me, sChanges)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Disposed = True
        End Sub
    End Class

    Public Class dbResult
        Private m_Packet As dbPacket

        Public Sub New()
            Me.New("SUCCESS")
        End Sub

        Public Sub New(ByVal sResult As String, Optional ByVal sErrorCode As String = "", Optional ByVal sDescription As String = "")
            m_Packet = New dbPacket("Result")
            m_Packet.Value("Result") = sResult
            If Len(sErrorCode) > 0 Then m_Packet.Value("ErrorCode") = sErrorCode
            If Len(sDescription) > 0 Then m_Packet.Value("Description") = sDescription
        End Sub

        Public Sub New(ByVal sResult As String, ByVal Packet As dbPacket)
            m_Packet = If(Packet, New dbPacket("Result"))
            m_Packet.Value("Result") = sResult
        End Sub

        Public ReadOnly Property Packet() As dbPacket
            Get
                Return m_Packet
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Return UCase(m_Packet.Value("Result")) = "SUCCESS"
            End Get
        End Property

        Public ReadOnly Property Pending() As Boolean
            Get
                Return UCase(m_Packet.Value("Result")) = "PENDING"
            End Get
        End Property

        Public ReadOnly Property ErrorText() As String
            Get
                Return CStr(m_Packet.Value("Description", m_Packet.Value("ErrorCode")))
            End Get
        End Property

        Default Public ReadOnly Property Value(ByVal sPath As String, Optional ByVal DefaultValue As Object = "") As Object
            Get
                Return m_Packet.Value(sPath, DefaultValue)
            End Get
        End Property

        Public ReadOnly Property Entities() As dbEntities
            Get
                Return New dbEntities(m_Packet.SubPacket("Entities", False))
            End Get
        End Property

        Public ReadOnly Property FirstEntity() As dbPacket
            Get
                Return m_Packet.SubPacket("Entities\#1", False)
            End Get
        End Property

        Public Function Rows(ByVal sName As String) As List(Of dbRow)
            Dim p As dbPacket = m_Packet.SubPacket(sName, False)
            Return dbPacket.Children(p.Element).Select(Function(e) New dbRow(e)).ToList()
        End Function

        Public Overrides Function ToString() As String
            Return CStr(m_Packet.Value("Result"))
        End Function
    End Class

    ''' <summary>The rows of a result: live packets of its Entities.</summary>
    Public Class dbEntities
        Implements IEnumerable(Of dbPacket)
        Private ReadOnly m_Entities As dbPacket

        Friend Sub New(ByVal Entities As dbPacket)
            m_Entities = Entities
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Entities.Count
            End Get
        End Property

        Public ReadOnly Property Packet() As dbPacket
            Get
                Return m_Entities
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal sId As String) As dbPacket
            Get
                Return m_Entities.SubPackets.FirstOrDefault(Function(p) String.Equals(p.Id, sId, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of dbPacket) Implements IEnumerable(Of dbPacket).GetEnumerator
            Return m_Entities.SubPackets.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace
