' Stand-in for the HTMLConverter.HtmlToXamlConverter class, which no registry serves. It hands the
' HTML parsing on to HtmlAgilityPack and writes the plain XAML that the viewer's tabs need.
Namespace HTMLConverter

    Public Class HtmlToXamlConverter
        Private Shared ReadOnly Presentation As XNamespace = "http://schemas.microsoft.com/winfx/2006/xaml/presentation"
        Private ReadOnly root As XElement
        Private paragraph As XElement

        Private Sub New(ByVal root As XElement)
            Me.root = root
        End Sub

        ' The root is a FlowDocument, or a Section when asFlowDocument is False; Nothing or an empty
        ' string gives an empty root.
        Public Shared Function ConvertHtmlToXaml(ByVal htmlString As String, ByVal asFlowDocument As Boolean) As String
            Dim html As New HtmlDocument()
            html.LoadHtml(If(htmlString, String.Empty))
            Dim converter As New HtmlToXamlConverter(New XElement(Presentation + If(asFlowDocument, "FlowDocument", "Section")))
            converter.AddChildren(html.DocumentNode, Nothing)
            Return converter.root.ToString(SaveOptions.DisableFormatting)
        End Function

        ' Inlines go into container, or into the open Paragraph when container is Nothing.
        Private Sub AddChildren(ByVal node As HtmlNode, ByVal container As XElement)
            For Each child As HtmlNode In node.ChildNodes
                If child.NodeType = HtmlNodeType.Text Then
                    Dim text = HtmlEntity.DeEntitize(child.InnerText)
                    If Not String.IsNullOrWhiteSpace(text) Then Inlines(container).Add(New XElement(Presentation + "Run", New XAttribute("Text", text)))
                ElseIf child.NodeType = HtmlNodeType.Element Then
                    AddElement(child, container)
                End If
            Next
        End Sub

        Private Sub AddElement(ByVal element As HtmlNode, ByVal container As XElement)
            Select Case element.Name
                Case "br"
                    Inlines(container).Add(New XElement(Presentation + "LineBreak"))
                Case "b", "strong"
                    AddSpan(element, container, New XElement(Presentation + "Bold"))
                Case "i", "em"
                    AddSpan(element, container, New XElement(Presentation + "Italic"))
                Case "a"
                    Dim href = element.GetAttributeValue("href", String.Empty)
                    If href.Length = 0 Then
                        AddChildren(element, container)
                    Else
                        AddSpan(element, container, New XElement(Presentation + "Hyperlink", New XAttribute("NavigateUri", HtmlEntity.DeEntitize(href))))
                    End If
                ' Each of these tags only closes the open Paragraph, so its text starts a fresh
                ' one and a plain Paragraph results; the Microsoft sample converter instead builds
                ' List and ListItem elements for list items and Table elements for tables, which
                ' here fall to Case Else and pass through as inline content.
                Case "p", "div", "li", "h1", "h2", "h3", "h4", "h5", "h6"
                    paragraph = Nothing
                    AddChildren(element, Nothing)
                    paragraph = Nothing
                Case Else
                    AddChildren(element, container)
            End Select
        End Sub

        Private Sub AddSpan(ByVal element As HtmlNode, ByVal container As XElement, ByVal span As XElement)
            Inlines(container).Add(span)
            AddChildren(element, span)
        End Sub

        Private Function Inlines(ByVal container As XElement) As XElement
            If container IsNot Nothing Then Return container
            If paragraph Is Nothing Then
                paragraph = New XElement(Presentation + "Paragraph")
                root.Add(paragraph)
            End If
            Return paragraph
        End Function
    End Class

End Namespace
