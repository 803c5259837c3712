' Presents a comma-separated text file as a stream of XML nodes by overriding XmlReader: a "csv"
' root, one "row" element for each line, and each field as an attribute of its row. Read drives a
' small state machine. The first call opens the root, after consuming a header line when headers
' are enabled. Later calls alternate between a row's start element and its end element, and at end
' of input they yield the root's end element and then False. The current row's fields sit in a
' name/value collection that the attribute-navigation methods index into. Moving to an attribute
' overwrites the current node's name, type and value, and MoveToElement restores the row from the
' saved parent name.
Option Strict On

Imports System.Xml
Imports System.IO

Public Class XmlCsvReader
    Inherits XmlReader
    Private Const ROOT As String = "csv"

    ''' <summary>
    ''' Opened in the constructor and released only by Close.
    ''' </summary>
    Private m_fileStream As StreamReader

    Protected m_readState As System.Xml.ReadState

    Protected m_fileName As String

    ''' <summary>
    ''' Holds the fields of the most recently read line, keyed by column name.
    ''' NameValueCollection.Add merges a repeated key into one entry with comma-joined values, so
    ''' duplicate column names reduce AttributeCount.
    ''' </summary>
    Protected m_tokenValues As Specialized.NameValueCollection
    Protected m_headerValues() As String
    Protected m_hasColumnHeaders As Boolean

    ''' <summary>
    ''' -1 means no attribute is selected.
    ''' </summary>
    Protected m_currentAttributeIndex As Integer
    Protected m_currentLine As String

    Protected m_isRoot As Boolean
    ''' <summary>
    ''' Tells the next Read to emit the end element of the row just opened.
    ''' </summary>
    Protected m_mustCloseRow As Boolean
    ''' <summary>
    ''' Tells the next Read to stop and report end of file, because the root's end element has
    ''' already been emitted.
    ''' </summary>
    Protected m_mustCloseDocument As Boolean

    ''' <summary>
    ''' Holds the element name saved on the first move to an attribute, so MoveToElement can restore
    ''' it. An empty value means the reader is not positioned on an attribute.
    ''' </summary>
    Protected m_parentNode As String = ""

    Protected m_depth As Integer = 0
    Protected m_name As String = ""
    Protected m_nodeType As XmlNodeType = XmlNodeType.None
    Protected m_value As String = Nothing
    Private m_nameTable As New System.Xml.NameTable

    ''' <summary>
    ''' Setup methods read these public fields each time they build a node, so changing them
    ''' mid-read renames only later nodes.
    ''' </summary>
    Public CsvRowName As String = "row"
    Public CsvColumnPrefix As String = "col"

    Public Sub New(ByVal filename As String)
        InitializeClass(filename, False)
    End Sub

    Public Sub New(ByVal filename As String, ByVal hasColumnHeaders As Boolean)
        InitializeClass(filename, hasColumnHeaders)
    End Sub

    ''' <summary>
    ''' The StreamReader opens the file at once, so a missing or locked file makes the constructor
    ''' throw.
    ''' </summary>
    Private Sub InitializeClass(ByVal filename As String, ByVal hasColumnHeaders As Boolean)
        m_hasColumnHeaders = hasColumnHeaders
        m_fileName = filename
        m_fileStream = New StreamReader(filename)
        m_readState = System.Xml.ReadState.Initial

        m_tokenValues = New Specialized.NameValueCollection
        m_currentAttributeIndex = -1
        m_currentLine = ""
        m_isRoot = True
    End Sub

    Public ReadOnly Property HasColumnHeaders() As Boolean
        Get
            Return m_hasColumnHeaders
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' NameTable.Add returns the existing atomized instance for an equal string, so names
            ' from this reader can be compared by reference.
            Return m_nameTable.Add(m_name)
        End Get
    End Property

    Public Overrides ReadOnly Property LocalName() As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Overrides ReadOnly Property IsEmptyElement() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property NodeType() As XmlNodeType
        Get
            Return m_nodeType
        End Get
    End Property

    Public Overrides ReadOnly Property ReadState() As System.Xml.ReadState
        Get
            Return m_readState
        End Get
    End Property

    Public Overrides ReadOnly Property IsDefault() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property AttributeCount() As Integer
        Get
            ' Reflects the last line read, so the count stays nonzero on that row's end element
            ' and on the closing root.
            Return m_tokenValues.Count
        End Get
    End Property

    Public Overrides ReadOnly Property EOF() As Boolean
        Get
            Return m_readState = System.Xml.ReadState.EndOfFile
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal i As Integer) As String
        Get
            Return m_tokenValues.Item(i)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As String
        Get
            Return m_tokenValues.Item(name)
        End Get
    End Property

    Public Overrides ReadOnly Property Depth() As Integer
        Get
            If m_readState = System.Xml.ReadState.Interactive Then
                Return m_depth
            Else
                Return -1
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property HasValue() As Boolean
        Get
            If m_readState = System.Xml.ReadState.Interactive Then
                ' Only attribute nodes and their text carry a value. Element and EndElement
                ' nodes report no value.
                Return m_nodeType = XmlNodeType.Attribute OrElse m_nodeType = XmlNodeType.Text
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Value() As String
        Get
            If m_readState = System.Xml.ReadState.Interactive Then
                Return m_value
            Else
                Return ""
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NamespaceURI() As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property QuoteChar() As Char
        Get
            Return """"c
        End Get
    End Property

    Public Overrides ReadOnly Property XmlLang() As String
        Get
            Return ""
        End Get
    End Property


    Public Overrides ReadOnly Property XmlSpace() As System.Xml.XmlSpace
        Get
            Return System.Xml.XmlSpace.None
        End Get
    End Property


    Public Overrides ReadOnly Property BaseURI() As String
        Get
            Return ""
        End Get
    End Property


    Public Overrides ReadOnly Property Prefix() As String
        Get
            Return ""
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String, ByVal namespaceURI As String) As String
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Overrides ReadOnly Property NameTable() As System.Xml.XmlNameTable
        Get
            Return m_nameTable
        End Get
    End Property

    ''' <summary>
    ''' Every call returns True except the one after the root's end element, which switches the
    ''' state to EndOfFile and returns False.
    ''' </summary>
    Public Overrides Function Read() As Boolean
        If m_readState = System.Xml.ReadState.Initial Then

            If m_hasColumnHeaders Then
                ' An empty file gives "" here, and splitting "" yields one empty header name, so
                ' column 0 would be named "".
                m_headerValues = If(m_fileStream.ReadLine, "").Split(New Char() {","c})
            End If

            SetupRootNode()

            m_readState = System.Xml.ReadState.Interactive

            Return True

        ElseIf m_readState = System.Xml.ReadState.Interactive Then

            Dim i As Integer : Dim linetokens() As String : Dim columnName As String
            ' The pending end element is checked before any new line is read, so each row element
            ' is always followed by its end element.
            If Me.m_mustCloseRow Then
                SetupEndElement()
                Return True
            ElseIf Me.m_mustCloseDocument Then
                m_readState = System.Xml.ReadState.EndOfFile
                Return False
            End If

            ' Read the new row and setup the value of the m_tokenValues
            ' collection.
            m_currentLine = m_fileStream.ReadLine

            ' ReadLine returns Nothing only at end of input. That call reports the root's end
            ' element, and the following call ends the read.
            If Not m_currentLine Is Nothing Then
                m_readState = System.Xml.ReadState.Interactive
            Else
                SetupEndRootNode()
                Return True
            End If

            Me.m_tokenValues.Clear()
            ' Every comma separates fields, so "a,,b" gives three fields with an empty middle one.
            linetokens = m_currentLine.Split(New Char() {","c})
            ' Without headers and with the default prefix, the line "x,y" becomes col0="x" and
            ' col1="y".
            For i = 0 To linetokens.Length - 1

                If Me.m_hasColumnHeaders AndAlso i < m_headerValues.Length Then
                    ' Column names come from the header fields by position. Column i takes
                    ' header field i; fields past the header's end take the generated name.
                    columnName = m_headerValues(i)
                Else
                    ' Create column name
                    columnName = Me.CsvColumnPrefix & i.ToString
                End If

                Me.m_tokenValues.Add(columnName, linetokens(i))
            Next

            SetupElement()
            Return True

        End If

    End Function

    ''' <summary>
    ''' Positions the reader on the opening root element at depth 0 and clears both pending flags.
    ''' </summary>
    Private Sub SetupRootNode()
        m_isRoot = True
        m_mustCloseRow = False
        m_mustCloseDocument = False

        m_name = ROOT
        m_nodeType = XmlNodeType.Element
        m_depth = 0
        m_value = Nothing
    End Sub
    ''' <summary>
    ''' Sets the flag that makes the next Read return False.
    ''' </summary>
    Private Sub SetupEndRootNode()
        m_isRoot = False
        m_mustCloseRow = False
        m_mustCloseDocument = True

        m_name = ROOT
        m_nodeType = XmlNodeType.EndElement
        m_depth = 0
        m_value = Nothing
    End Sub

    ''' <summary>
    ''' Clears the row flag so the next Read reads a new line.
    ''' </summary>
    Private Sub SetupEndElement()
        m_isRoot = False
        m_mustCloseRow = False
        m_mustCloseDocument = False

        m_name = CsvRowName
        m_nodeType = XmlNodeType.EndElement
        m_depth = 1
        m_value = Nothing
    End Sub

    ''' <summary>
    ''' Sets the row flag so the next Read closes this row before reading further.
    ''' </summary>
    Private Sub SetupElement()
        m_isRoot = False
        m_mustCloseRow = True
        m_mustCloseDocument = False

        m_name = CsvRowName
        m_nodeType = XmlNodeType.Element
        ' Resets the attribute cursor so attribute navigation on the new row starts from the
        ' beginning.
        m_currentAttributeIndex = -1
        m_depth = 1
        m_value = Nothing
    End Sub

    ''' <summary>
    ''' The element name is saved only when nothing is saved yet, so moving across several
    ''' attributes keeps the row's name for MoveToElement.
    ''' </summary>
    Private Sub SetupAttribute()
        If m_parentNode = "" Then m_parentNode = m_name
        m_nodeType = XmlNodeType.Attribute

        ' The key and the value come from the same index, so the name and the value always
        ' describe the same field.
        m_name = m_tokenValues.Keys(m_currentAttributeIndex)
        m_value = m_tokenValues.Item(m_currentAttributeIndex)
    End Sub

    Public Overrides Sub Close()
        m_fileStream.Close()
        m_readState = System.Xml.ReadState.Closed
    End Sub

    Public Overrides Function MoveToFirstAttribute() As Boolean
        ' Returns False for a row with no fields and leaves the reader where it was.
        If m_tokenValues.Count = 0 Then Return False
        m_currentAttributeIndex = 0
        Me.SetupAttribute()
        Return True
    End Function

    Public Overrides Function MoveToNextAttribute() As Boolean
        ' Starting from -1 on a fresh row, the first call selects index 0. With 3 fields, a call
        ' made while on index 2 returns False.
        If Me.m_currentAttributeIndex < Me.m_tokenValues.Count - 1 Then
            Me.m_currentAttributeIndex += 1
        Else
            Return False
        End If

        Me.SetupAttribute()
        Return True
    End Function

    ''' <summary>
    ''' Only the node type and depth change, and the name and value are kept, so Value still returns
    ''' the field text. A second call returns False because the node is no longer an Attribute.
    ''' </summary>
    Public Overrides Function ReadAttributeValue() As Boolean
        If m_nodeType = XmlNodeType.Attribute Then
            m_nodeType = XmlNodeType.Text
            m_depth = 2
            Return True
        End If
        Return False
    End Function

    Public Overrides Function GetAttribute(ByVal i As Integer) As String
        Return Me.m_tokenValues.Item(i)
    End Function

    Public Overrides Function GetAttribute(ByVal name As String) As String
        Return Me.m_tokenValues.Item(name)
    End Function

    ''' <summary>
    ''' Expects an index from 0 to AttributeCount - 1, which SetupAttribute passes straight to the
    ''' collection.
    ''' </summary>
    Public Overrides Sub MoveToAttribute(ByVal i As Integer)
        Me.m_currentAttributeIndex = i
        Me.SetupAttribute()
    End Sub

    Public Overrides Function MoveToAttribute(ByVal name As String) As Boolean
        ' The search is linear over the keys in insertion order and stops at the first matching
        ' name.
        For attIndex As Integer = 0 To AttributeCount - 1
            If Me.m_tokenValues.Keys.Item(attIndex) = name Then
                Me.m_currentAttributeIndex = attIndex
                Me.SetupAttribute()
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Function MoveToElement() As Boolean
        ' Restores the row element from either an attribute or its text node, resets depth to 1
        ' and clears the saved name for the next attribute walk.
        If m_nodeType <> XmlNodeType.Attribute AndAlso m_nodeType <> XmlNodeType.Text Then Return False
        Me.m_currentAttributeIndex = -1
        m_nodeType = XmlNodeType.Element
        m_name = m_parentNode
        m_parentNode = ""
        m_depth = 1
        m_value = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Rows carry only attributes, so the inner XML is always empty while the reader is
    ''' interactive.
    ''' </summary>
    Public Overrides Function ReadInnerXml() As String
        If m_readState = System.Xml.ReadState.Interactive Then
            Return ""
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a self-closing row tag from the current fields, whatever node the reader is on. For
    ''' example, col0="a&amp;b" becomes &lt;row col0="a&amp;amp;b" /&gt;, with values escaped by
    ''' SecurityElement.Escape.
    ''' </summary>
    Public Overrides Function ReadOuterXml() As String
        If m_readState = System.Xml.ReadState.Interactive Then
            Dim result As New Text.StringBuilder
            result.Append("<")
            result.Append(CsvRowName)
            result.Append(" ")
            ' Enumerating a NameValueCollection yields its keys, which are then used to look up
            ' each value.
            For Each att As String In Me.m_tokenValues
                result.Append(att)
                result.Append("=")
                result.Append(QuoteChar)
                result.Append(Security.SecurityElement.Escape(Me.m_tokenValues.Item(att)))
                result.Append(QuoteChar)
                result.Append(" ")
            Next
            result.Append("/>")

            Return result.ToString
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the current node's value without advancing the reader.
    ''' </summary>
    Public Overrides Function ReadString() As String
        Return Me.Value
    End Function

    ''' <summary>
    ''' Namespace-qualified lookups are not supported, and calling them throws.
    ''' </summary>
    Public Overrides Function GetAttribute(ByVal name As String, ByVal namespaceURI As String) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function LookupNamespace(ByVal prefix As String) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function MoveToAttribute(ByVal name As String, ByVal ns As String) As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Sub ResolveEntity()
        Throw New NotImplementedException

    End Sub

End Class
