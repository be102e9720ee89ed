' Reads values from an XML file through one XmlDocument and a shared XmlNodeList. OpenXMLDoc must
' run first; XMLSNode then selects nodes by XPath into the shared list, which GetNodeVal reads.
' GetNodeNodeVal and GetFiles select their own paths under updates and so replace whatever an
' earlier XMLSNode call chose. ContentsDetails and FileDetails are plain holders for the values
' those two methods return.
Imports System
Imports System.Xml


Namespace XMLClass

''' <summary>
''' XMLファイルに書かれた内容を読み込む
''' </summary>
''' <remarks></remarks>
Public Class XML_Class

    Private xmldoc As XmlDocument
    Private nodelist As XmlNodeList
    ''' <summary>
    ''' XMLファイルを開く
    ''' </summary>
    ''' <param name="FileName">ファイルパス</param>
    ''' <remarks></remarks>
    Public Sub OpenXMLDoc(ByVal FileName As String)
        xmldoc = New XmlDocument()
        ' Clearing the resolver keeps Load from fetching external DTDs or entities the file refers
        ' to.
        xmldoc.XmlResolver = Nothing
        xmldoc.Load(FileName)
    End Sub

    ''' <summary>
    ''' 読み込みたいセクションを指定する
    ''' </summary>
    ''' <param name="NodeName">セクションのパス</param>
    ''' <remarks></remarks>
    Public Sub XMLSNode(ByVal NodeName As String)
        ' The selection stays in nodelist until the next call, including the ones made inside
        ' GetNodeNodeVal and GetFiles.
        nodelist = xmldoc.SelectNodes(NodeName)
    End Sub

    ''' <summary>
    ''' 指定されたセクション内の項目の値を指定する
    ''' </summary>
    ''' <param name="Keyname">項目の名前</param>
    ''' <returns>値</returns>
    ''' <remarks></remarks>
    Public Function GetNodeVal(ByVal Keyname As String) As String
        Dim val As String = ""
        ' Each node overwrites val, so the last node's attribute value is returned, or an empty
        ' string when nothing matched; a node lacking the attribute makes GetNamedItem return
        ' Nothing and the Value access throw.
        For Each n As XmlNode In nodelist
            val = n.Attributes.GetNamedItem(Keyname).Value

        Next
        Return val

    End Function

    Public Class ContentsDetails
        Private _Contents As String
        Public Property Contents() As String
            Get
                Return _Contents
            End Get
            Set(ByVal value As String)
                _Contents = value
            End Set
        End Property
    End Class

    Public Function GetNodeNodeVal() As List(Of ContentsDetails)

        Dim list As New List(Of ContentsDetails)

        XMLSNode("updates/verdate")

        For Each n As XmlNode In nodelist
            Dim c As New ContentsDetails
            ' Only the text of the first child of each updates/verdate element is kept.
            c.Contents = n.ChildNodes.Item(0).InnerText
            list.Add(c)
        Next

        Return list


    End Function

    Public Class FileDetails
        Private _File As String
        Private _Server As String
        Private _Version As String
        Private _Local As String()
        Private _Update As Double()

        Public Property File() As String
            Get
                Return _File
            End Get
            Set(ByVal value As String)
                _File = value
            End Set
        End Property
        Public Property Server() As String
            Get
                Return _Server
            End Get
            Set(ByVal value As String)
                _Server = value
            End Set
        End Property
        Public Property Version() As String
            Get
                Return _Version
            End Get
            Set(ByVal value As String)
                _Version = value
            End Set
        End Property
        Public Property Local() As String()
            Get
                Return _Local
            End Get
            Set(ByVal value As String())
                _Local = value
            End Set
        End Property
        Public Property Update() As Double()
            Get
                Return _Update
            End Get
            Set(ByVal value As Double())
                _Update = value
            End Set
        End Property


    End Class


    Public Function GetFiles() As List(Of FileDetails)
        Dim list As New List(Of FileDetails)
        XMLSNode("updates/file")

        ' Children are read by position: server, version, a list of local entries, then a list of
        ' numbers, with the name from an attribute; a file element with fewer children makes Item
        ' return Nothing and the access throw.
        For Each n As XmlNode In nodelist
            Dim f As New FileDetails
            f.File = n.Attributes.GetNamedItem("name").Value
            f.Server = n.ChildNodes.Item(0).InnerText
            f.Version = n.ChildNodes.Item(1).InnerText
            ' ReDim sizes each array to its child count, so an empty list gives a zero-length
            ' array.
            ReDim f.Local(n.ChildNodes.Item(2).ChildNodes.Count - 1)
            For i As Integer = 0 To n.ChildNodes.Item(2).ChildNodes.Count - 1
                f.Local(i) = n.ChildNodes.Item(2).ChildNodes.Item(i).InnerText
            Next
            ReDim f.Update(n.ChildNodes.Item(3).ChildNodes.Count - 1)
            For i As Integer = 0 To n.ChildNodes.Item(3).ChildNodes.Count - 1
                ' Parsed with the invariant culture, so the decimal separator is a dot on every
                ' machine. Non-numeric text throws FormatException.
                f.Update(i) = Double.Parse(n.ChildNodes.Item(3).ChildNodes.Item(i).InnerText, System.Globalization.CultureInfo.InvariantCulture)
            Next
            list.Add(f)
        Next

        Return list

    End Function

End Class

End Namespace
