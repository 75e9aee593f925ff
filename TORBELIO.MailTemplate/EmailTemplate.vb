Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' A mail read from a template file in a folder, e.g. Templates\SendPassword.xml:
''' &lt;EmailTemplate&gt;&lt;From&gt;…&lt;/From&gt;&lt;Subject&gt;…&lt;/Subject&gt;&lt;Body Html="true"&gt;…&lt;/Body&gt;&lt;/EmailTemplate&gt;
''' (From optional). LoadData fills the placeholders %Key% in subject and body with the values.
''' </summary>
Public Class EmailTemplate
    Public Property From As String = ""
    Public Property [To] As String() = New String() {}
    Friend Subject As String
    Friend Body As String
    Friend IsHtml As Boolean

    Public Sub New(TemplateFolder As String, TemplateName As String)
        Dim Template As XElement = XDocument.Load(Path.Combine(TemplateFolder, TemplateName)).Root
        From = CStr(Template.Element("From"))
        Subject = CStr(Template.Element("Subject"))
        Body = CStr(Template.Element("Body"))
        IsHtml = String.Equals(CStr(Template.Element("Body").Attribute("Html")), "true", StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>Sets one recipient.</summary>
    Public Property ToSingleAddress As String
        Get
            Return If([To].Length > 0, [To](0), "")
        End Get
        Set(value As String)
            [To] = New String() {value}
        End Set
    End Property

    Public Sub LoadData(Data As Dictionary(Of String, Object))
        For Each Item As KeyValuePair(Of String, Object) In Data
            Dim Value As String = If(Item.Value Is Nothing, "", Item.Value.ToString())
            Subject = Subject.Replace("%" & Item.Key & "%", Value)
            Body = Body.Replace("%" & Item.Key & "%", Value)
        Next
    End Sub
End Class
