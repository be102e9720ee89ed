Imports System.IO
Imports AutoUpdate_PassKari2Trial.XMLClass
Imports Xunit

''' <summary>
''' Covers XML_Class parsing of the update-list format that UpdateSite serves.
''' </summary>
Public Class XmlClassTests
    ''' <summary>
    ''' The temp file is deleted right after OpenXMLDoc, so everything later reads the loaded
    ''' document, not the file.
    ''' </summary>
    Private Shared Function Open(ByVal text As String) As XML_Class
        Dim file As String = Path.GetTempFileName()
        System.IO.File.WriteAllText(file, text)
        Dim xml As New XML_Class
        xml.OpenXMLDoc(file)
        System.IO.File.Delete(file)
        Return xml
    End Function

    <Fact>
    Public Sub ReadsTotalNotesAndFiles()
        Dim xml As XML_Class = Open("<updates total=""3""><verdate>" & vbTab & "1.0.3 の修正</verdate>" &
            "<file name=""main""><server>updates.example</server><version>1.0.3</version>" &
            "<local><path>a.txt</path><path>data\words.txt</path></local><update><no>3</no><no>2.5</no></update></file></updates>")
        ' XMLSNode selects the node that GetNodeVal, GetNodeNodeVal and GetFiles then read; the
        ' tab before the note text is kept as it is.
        xml.XMLSNode("/updates")
        Assert.Equal("3", xml.GetNodeVal("total"))
        Assert.Equal(vbTab & "1.0.3 の修正", xml.GetNodeNodeVal().Single().Contents)
        Dim f As XML_Class.FileDetails = xml.GetFiles().Single()
        Assert.Equal("main", f.File)
        Assert.Equal("updates.example", f.Server)
        Assert.Equal("1.0.3", f.Version)
        ' Local and Update are parallel lists built from the children of local and update,
        ' whatever those children are named (path and no here, n in WindowTests).
        Assert.Equal({"a.txt", "data\words.txt"}, f.Local)
        Assert.Equal({3.0, 2.5}, f.Update)
        ' The list is written with a dot, whatever the machine's culture.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so parsing by the current culture would misread 2.5.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal({3.0, 2.5}, xml.GetFiles().Single().Update)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub FailuresTheCommentsName()
        ' Selecting before any document is opened throws NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Sub() Call New XML_Class().XMLSNode("/updates"))
        Dim xml As XML_Class = Open("<updates total=""1""><verdate/><file name=""x""><server/><version/><local/><update><no>x</no></update></file></updates>")
        ' A path that matches nothing selects nothing, and GetNodeVal then returns "".
        xml.XMLSNode("/missing")
        Assert.Equal("", xml.GetNodeVal("total"))
        xml.XMLSNode("/updates")
        ' On the root, a missing attribute and a verdate without text throw
        ' NullReferenceException; an update number that is not numeric throws FormatException.
        Assert.Throws(Of NullReferenceException)(Function() xml.GetNodeVal("nothing"))
        Assert.Throws(Of NullReferenceException)(Function() xml.GetNodeNodeVal())
        Assert.Throws(Of FormatException)(Function() xml.GetFiles())
    End Sub
End Class
