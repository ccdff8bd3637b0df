' Converts between a small HTML subset and a WPF FlowDocument, and wraps the Descr element that
' displays it. CreateFlowFromHTML scans the markup one character at a time. It turns the text
' between tags into Runs that carry the current bold and italic state, and groups them into
' Paragraphs and bulleted Lists. CreateHTMLFromFlow walks the blocks back into markup. Both are
' shared, keep no state between calls and pass results only through their arguments and return
' values. Document hands a built document to Descr, and the remaining properties forward font and
' brush settings straight to Descr.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Web

Public Class El_EditDescrBox


    Public Property HTMLData As String

    ''' <summary>
    ''' Passes straight through to Descr, so reading returns the live document the user sees and
    ''' setting replaces it whole.
    ''' </summary>
    Public Property Document As FlowDocument
        Set(value As FlowDocument)
            Descr.Document = value
        End Set
        Get
            Return Descr.Document
        End Get
    End Property

    ''' <summary>
    ''' True when the document holds no text but white space; the full views hide the description
    ''' panel then.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrWhiteSpace(New TextRange(Descr.Document.ContentStart, Descr.Document.ContentEnd).Text)
        End Get
    End Property

    ''' <summary>
    ''' The value is applied unchanged; only the constructor passes a size through getVSize.
    ''' </summary>
    Public Property sFontSize As Double
        Set(value As Double)
            Descr.FontSize = value
        End Set
        Get
            Return Descr.FontSize
        End Get
    End Property

    Public Property sBackground As Brush
        Set(value As Brush)
            Descr.Background = value
        End Set
        Get
            Return Descr.Background
        End Get
    End Property

    Public Property sBorderBrush As Brush
        Set(value As Brush)
            Descr.BorderBrush = value
        End Set
        Get
            Return Descr.BorderBrush
        End Get
    End Property

    Public Property sForeground As Brush
        Set(value As Brush)
            Descr.Foreground = value
        End Set
        Get
            Return Descr.Foreground
        End Get
    End Property

    Public Property sFontFamily As FontFamily
        Set(value As FontFamily)
            Descr.FontFamily = value
        End Set
        Get
            Return Descr.FontFamily
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Scales the font size given in XAML once, at creation; later assignments through
        ' sFontSize are not scaled.
        Descr.FontSize = getVSize(Descr.FontSize)
    End Sub


    ''' <summary>
    ''' Outside a tag, every character except CR and LF is appended to ActStr. Each tag from a
    ''' "&lt;" to the next "&gt;" first flushes ActStr as a Run with the current weight and style,
    ''' unless the tag is br, and then updates that state or the block structure. A paragraph
    ''' reaches Result only when it holds inlines, so empty p tags leave no blocks. Example:
    ''' "&lt;p&gt;Hi &lt;b&gt;there&lt;/b&gt;&lt;/p&gt;" gives one Paragraph with a regular Run "Hi
    ''' " and a bold Run "there".
    ''' </summary>
    Public Shared Function CreateFlowFromHTML(ByVal HTMLText As String) As FlowDocument

        Try

            Dim Result As New FlowDocument
            Dim ActParagraph As New Paragraph
            ' Open ul elements. A List is added to Result only at its closing tag, and only if it
            ' received items.
            Dim ActList As New Stack(Of List)
            Dim ActFont As FontWeight = FontWeights.Regular
            Dim ActFontStyle As FontStyle = FontStyles.Normal
            Dim ActStr As String = ""
            ' True inside a ul but outside an li. Text met then is dropped, so only li content
            ' reaches the list.
            Dim InCicle As Boolean = False
            For i = 0 To HTMLText.Length - 1
                If HTMLText(i) = "<" Then
                    Dim j As Integer = i + 1
                    Dim cH As String = ""
                    ' A "<" with no later ">" ends this loop without moving i. The "<" itself is
                    ' dropped, and the characters after it are read as plain text.
                    While j < HTMLText.Length
                        If HTMLText(j) = ">" Then
                            ' The tag is lowercased and its brackets stripped, but its attributes
                            ' stay in cH. The tests therefore use StartsWith, so "p class=x" still
                            ' counts as p.
                            cH = HTMLText.Substring(i, j - i + 1).ToLower.Replace("<", "").Replace(">", "")
                            ' Text before a br stays in ActStr, so the line break ends up inside
                            ' the same Run.
                            If cH.StartsWith("br") = False Then
                                If String.IsNullOrEmpty(ActStr) = False Then
                                    ' Entities such as &amp; are decoded only here, when text
                                    ' becomes a Run.
                                    ActParagraph.Inlines.Add(New Run(HttpUtility.HtmlDecode(ActStr)) With {
                                .FontWeight = ActFont,
                                .FontStyle = ActFontStyle
                        })
                                    ActStr = ""
                                End If
                            End If
                            If cH.StartsWith("br") Then
                                ' A br becomes CRLF inside the run text; CreateHTMLFromFlow turns
                                ' CRLF back into br.
                                ActStr += vbCrLf
                            ElseIf cH.StartsWith("i") Then
                                ActFontStyle = FontStyles.Italic
                            ElseIf cH.StartsWith("strong") OrElse cH.StartsWith("b") OrElse cH.StartsWith("em") Then
                                ActFont = FontWeights.Bold
                            ElseIf cH.StartsWith("p") OrElse cH.StartsWith("li") Then
                                InCicle = False
                                If ActParagraph.Inlines.Count > 0 Then
                                    Result.Blocks.Add(ActParagraph)
                                End If
                                ActParagraph = New Paragraph With {.Margin = New Thickness(0)}
                            ElseIf cH.StartsWith("ul") Then
                                InCicle = True
                                ActList.Push(New List)
                            ElseIf cH.StartsWith("/i") Then
                                ActFontStyle = FontStyles.Normal
                            ElseIf cH.StartsWith("/strong") OrElse cH.StartsWith("/b") OrElse cH.StartsWith("/em") Then
                                ActFont = FontWeights.Regular
                            ElseIf cH.StartsWith("/p") Then
                                If ActParagraph.Inlines.Count > 0 Then
                                    Result.Blocks.Add(ActParagraph)
                                End If
                                ActParagraph = New Paragraph With {.Margin = New Thickness(0)}
                            ElseIf cH.StartsWith("/ul") Then
                                InCicle = False
                                If ActList.Count > 0 Then
                                    ' A list without items stays on the stack and is not added.
                                    If ActList.Peek.ListItems.Count > 0 Then
                                        Result.Blocks.Add(ActList.Pop)
                                    End If
                                End If
                            ElseIf cH.StartsWith("/li") Then
                                ' Back outside an li, so text is skipped until the next li.
                                InCicle = True
                                If ActParagraph.Inlines.Count > 0 Then
                                    If ActList.Count > 0 Then
                                        ' Requires an open ul. Without one, the paragraph is kept
                                        ' and later added as an ordinary block by the next p, the
                                        ' next li or the end of input.
                                        ActList.Peek.ListItems.Add(New ListItem(ActParagraph))
                                        ActParagraph = New Paragraph With {.Margin = New Thickness(0)}
                                    End If
                                End If
                            End If
                            ' Resumes the outer loop after the ">"; the For loop's Next then steps
                            ' past it.
                            i = j
                            Exit While
                        End If
                        j += 1
                    End While
                Else
                    ' Line breaks in the source are ignored; only br produces one.
                    If HTMLText(i) <> vbLf AndAlso HTMLText(i) <> vbCr Then
                        If InCicle = False Then
                            ActStr += HTMLText(i)
                        End If
                    End If
                End If
            Next
            ' Text left after the last tag closes the document. Runs already in ActParagraph are
            ' added with or without such leftover text.
            If String.IsNullOrEmpty(ActStr) = False Then
                ActParagraph.Inlines.Add(New Run(HttpUtility.HtmlDecode(ActStr)) With {
                        .FontWeight = ActFont,
                        .FontStyle = ActFontStyle
                        })
            End If
            If ActParagraph.Inlines.Count > 0 Then
                Result.Blocks.Add(ActParagraph)
            End If
            Return Result
        Catch ex As Exception
            ' Any exception, including the NullReferenceException from a Nothing input, yields a
            ' one-paragraph document holding a fixed message followed by ex.Message, instead of
            ' throwing.
            Return New FlowDocument(New Paragraph(New Run("Загружаемый текст не распознан. " + ex.Message)))
        End Try

    End Function

    ''' <summary>
    ''' Inverse of CreateFlowFromHTML. It emits only p, ul/li, b, i and br, and HTML-encodes the run
    ''' text. A LineBreak inline becomes br, and other inlines contribute their plain text.
    ''' </summary>
    Public Shared Function CreateHTMLFromFlow(ByVal Doc As FlowDocument) As String

        Try

            Dim Res As String = ""
            ' The tag state carries across inlines and is closed and reset at the end of each
            ' paragraph or list item, so tags never span blocks. FontWeights.Normal and Regular
            ' are the same weight, so the reset matches the Regular starting value.
            Dim ActFont As FontWeight = FontWeights.Regular
            Dim ActFontStyle As FontStyle = FontStyles.Normal
            For Each tBlock As Block In Doc.Blocks
                If TypeOf tBlock Is Paragraph Then
                    With DirectCast(tBlock, Paragraph)
                        ' A paragraph is written only when its first inline has text. If that
                        ' inline is empty, the whole paragraph is skipped, later inlines included.
                        If .Inlines.Count > 0 AndAlso String.IsNullOrEmpty(InlineText(.Inlines.First)) = False Then
                            Res += "<p>"
                            For Each xitem As Inline In .Inlines
                                ' Tags are emitted only when the weight or style changes, and any
                                ' weight other than Bold closes b. Example: runs "Hi " (regular)
                                ' and "there" (bold) give "<p>Hi <b>there</b></p>": the second run
                                ' opens b, and the end of the paragraph closes it.
                                If ActFont <> xitem.FontWeight Then
                                    ActFont = xitem.FontWeight
                                    If ActFont = FontWeights.Bold Then
                                        Res += "<b>"
                                    Else
                                        Res += "</b>"
                                    End If
                                End If
                                If ActFontStyle <> xitem.FontStyle Then
                                    ActFontStyle = xitem.FontStyle
                                    If ActFontStyle = FontStyles.Italic Then
                                        Res += "<i>"
                                    Else
                                        Res += "</i>"
                                    End If
                                End If
                                ' Encoding first leaves CRLF untouched, so each CRLF from a br or
                                ' a LineBreak turns back into br without the br itself being
                                ' encoded.
                                Res += HttpUtility.HtmlEncode(InlineText(xitem)).Replace(vbCrLf, "<br>")
                            Next
                            If ActFont <> FontWeights.Normal Then
                                Res += "</b>"
                                ActFont = FontWeights.Normal
                            End If
                            If ActFontStyle <> FontStyles.Normal Then
                                Res += "</i>"
                                ActFontStyle = FontStyles.Normal
                            End If
                            Res += "</p>"
                        End If
                    End With
                ElseIf TypeOf tBlock Is List Then
                    With DirectCast(tBlock, List)
                        If .ListItems.Count > 0 Then
                            Res += "<ul>"
                            For Each xitem As ListItem In .ListItems
                                Res += "<li>"
                                ' Each block in a list item is cast to Paragraph, so any other
                                ' block type throws and the Catch returns "". The paragraphs of
                                ' one item are joined into a single li with no separator.
                                For Each xParagraph As Paragraph In xitem.Blocks
                                    For Each xWord As Inline In xParagraph.Inlines
                                        If ActFont <> xWord.FontWeight Then
                                            ActFont = xWord.FontWeight
                                            If ActFont = FontWeights.Bold Then
                                                Res += "<b>"
                                            Else
                                                Res += "</b>"
                                            End If
                                        End If
                                        If ActFontStyle <> xWord.FontStyle Then
                                            ActFontStyle = xWord.FontStyle
                                            If ActFontStyle = FontStyles.Italic Then
                                                Res += "<i>"
                                            Else
                                                Res += "</i>"
                                            End If
                                        End If
                                        Res += HttpUtility.HtmlEncode(InlineText(xWord)).Replace(vbCrLf, "<br>")
                                    Next
                                Next
                                If ActFont <> FontWeights.Normal Then
                                    Res += "</b>"
                                    ActFont = FontWeights.Normal
                                End If
                                If ActFontStyle <> FontStyles.Normal Then
                                    Res += "</i>"
                                    ActFontStyle = FontStyles.Normal
                                End If
                                Res += "</li>"
                            Next
                            Res += "</ul>"
                        End If
                    End With
                End If
            Next
            Return Res

        Catch ex As Exception
            ' On any failure the whole result is discarded. The empty string returned looks the
            ' same as the output for an empty document.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' A Run gives its own text and a LineBreak gives CRLF. Any other inline gives the plain text
    ''' of its content range, which flattens spans and drops their formatting.
    ''' </summary>
    Private Shared Function InlineText(ByVal x As Inline) As String
        If TypeOf x Is Run Then Return DirectCast(x, Run).Text
        If TypeOf x Is LineBreak Then Return vbCrLf
        Return New TextRange(x.ContentStart, x.ContentEnd).Text
    End Function

End Class
