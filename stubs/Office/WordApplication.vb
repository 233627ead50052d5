' Stand-in for Microsoft Word's automation object (ProgId "Word.Application"), which the plug-in's
' report and grid exports start with CreateObject and drive by late binding. There is no COM here:
' CreateObject makes this class by its ProgId. Only the members the plug-in calls: Visible and
' Documents.Open; an opened document keeps the file's text (a page's markup taken out) and can be
' saved again with SaveAs.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Office

    <ComVisible(True), ProgId("Word.Application")>
    Public Class WordApplication
        Public Property Visible As Boolean
        Public ReadOnly Property Documents As New WordDocuments(Me)
        Public Property ActiveDocument As WordDocument
    End Class

    Public Class WordDocuments
        Private ReadOnly OwnApp As WordApplication
        Private ReadOnly DocLst As New List(Of WordDocument)

        Friend Sub New(App As WordApplication)
            OwnApp = App
        End Sub

        ''' <summary>Opens a file as a document; a page is read as its text, one line per row or paragraph.</summary>
        Public Function Open(FilNam As String) As WordDocument
            Dim FilTxt As String = File.ReadAllText(FilNam)
            If Regex.IsMatch(FilTxt, "<html", RegexOptions.IgnoreCase) Then
                FilTxt = Regex.Replace(FilTxt, "<(head|script|style)[^>]*>.*?</\1>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                FilTxt = Regex.Replace(FilTxt, "[\r\n]+", "")
                FilTxt = Regex.Replace(FilTxt, "</t[dh]>", vbTab, RegexOptions.IgnoreCase)
                FilTxt = Regex.Replace(FilTxt, "<br\s*/?>|</tr>|</p>|</h\d>", vbCrLf, RegexOptions.IgnoreCase)
                FilTxt = Net.WebUtility.HtmlDecode(Regex.Replace(FilTxt, "<[^>]+>", ""))
            End If
            Dim NewDoc As New WordDocument With {.FullName = FilNam, .Text = FilTxt}
            DocLst.Add(NewDoc)
            OwnApp.ActiveDocument = NewDoc
            Return NewDoc
        End Function
    End Class

    Public Class WordDocument
        Public Property FullName As String
        ''' <summary>The document's text.</summary>
        Public Property Text As String

        Public Sub SaveAs(FilNam As String)
            File.WriteAllText(FilNam, Text)
            FullName = FilNam
        End Sub
    End Class

End Namespace
