Imports System.Xml

''' <summary>
''' The tips the Tips window shows. They are read once per run from tips.lr beside phrases.lr in
''' the language folder, and kept here so that later openings go on from the last tip shown.
''' </summary>
Public Module TipsReader

    Public htTips As New Hashtable
    ''' <summary>The tip ids in file order; the Tips window shows htTips(Nums(CurrentTip)).</summary>
    Public Nums As New List(Of Integer)
    Public CurrentTip As Integer = -1

    ''' <summary>
    ''' Reads LanguageTips/Tips/Tip elements (attribute id, text). A missing or unreadable file
    ''' leaves the table empty.
    ''' </summary>
    Public Sub ReadTips()
        htTips.Clear()
        Nums.Clear()
        CurrentTip = -1
        Try
            Dim TipsDoc As New XmlDocument
            TipsDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\Languages\" & Lang & "\tips.lr")
            For Each Tip As XmlElement In TipsDoc.SelectNodes("LanguageTips/Tips/Tip")
                Dim id As Integer = CInt(Tip.GetAttribute("id"))
                htTips.Add(id.ToString, Tip.InnerText.Trim)
                Nums.Add(id)
            Next
        Catch ex As Exception
        End Try
    End Sub

End Module
