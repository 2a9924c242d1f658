' Renders an HTML diff table, set through the DifferenceText dependency property, as two
' side-by-side stacks of text lines: the original on the left and the edited text on the right.
' Each new value clears both panels and starts an asynchronous parse. The HTML is loaded on a
' worker thread, and then each table row becomes one TextBlock per side. A side with no text gets
' an empty block, so the two stacks stay aligned row by row. The changeCount field, shared by the
' change handler and the parser, lets a parse stop when a newer value arrives while it is still
' loading. The two scroll viewers copy each other's offsets.
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports HtmlAgilityPack
Imports MahApps.Metro.Controls.Dialogs
Imports WikiHelper

Public Class ShowDiffControl
    ''' <summary>
    ''' Each new block copies the control's current font settings, so lines in both panels render
    ''' alike.
    ''' </summary>
    Private Function GetTextBlock() As TextBlock
        Return New TextBlock With {
                    .FontFamily = FontFamily,
                    .FontSize = FontSize,
                    .FontStretch = FontStretch,
                    .FontWeight = FontWeight}
    End Function


    ''' <summary>
    ''' This is the CLR wrapper over DifferenceTextProperty. Bindings set the dependency property
    ''' directly, so work on a new value belongs in DifferenceText_Changed, not in this setter.
    ''' </summary>
    Public Property DifferenceText As String
        Get
            Return GetValue(DifferenceTextProperty)
        End Get
        Set
            SetValue(DifferenceTextProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' A Nothing argument leaves that panel untouched. Callers pass an empty block instead, so that
    ''' row pairs stay in step.
    ''' </summary>
    Private Sub AddToStackPanel(ByVal leftBlock As TextBlock, ByVal rightBlock As TextBlock)
        If leftBlock IsNot Nothing Then
            OriginalTextPanel.Children.Add(leftBlock)
        End If
        If rightBlock IsNot Nothing Then
            EditedTextPanel.Children.Add(rightBlock)
        End If
    End Sub

    ''' <summary>
    ''' Adds one Run for one child node of a diff cell. Plain text gets the given background, del
    ''' and ins elements get their own fixed highlights, and any other element is dropped. InnerText
    ''' still holds entities, hence the decoding.
    ''' </summary>
    Private Sub ParseEditDetail(ByVal tb As TextBlock, ByVal node As HtmlNode, Optional ByVal background As Color = Nothing)
        Dim defaultBackground As Color = If(IsNothing(background), Colors.Black, background)
        Select Case node.Name
            Case HtmlNode.HtmlNodeTypeNameText
                tb.Inlines.Add(New Documents.Run(WebUtility.HtmlDecode(node.InnerText)) With {
                .Background = New SolidColorBrush(defaultBackground)
                })
            Case "del"
                tb.Inlines.Add(New Documents.Run(WebUtility.HtmlDecode(node.InnerText)) With {
                .Background = New SolidColorBrush(Color.FromRgb(&HFE, &HEE, &HC8))
                })
            Case "ins"
                tb.Inlines.Add(New Documents.Run(WebUtility.HtmlDecode(node.InnerText)) With {
                .Background = New SolidColorBrush(Color.FromRgb(&HD8, &HEC, &HFF))
                })
        End Select
    End Sub

    ''' <summary>
    ''' This is a shared callback, so it reaches the instance through sender. The Async Sub lets the
    ''' clearing happen at once while the parse continues later.
    ''' </summary>
    Private Shared Async Sub DifferenceText_Changed(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim thisControl = CType(sender, ShowDiffControl)
        ' Both panes are emptied first so a new value replaces the old diff. A blank value leaves
        ' them empty, and a parse of an earlier value that is still loading adds nothing.
        thisControl.changeCount += 1
        thisControl.OriginalTextPanel.Children.Clear()
        thisControl.EditedTextPanel.Children.Clear()
        Dim text As String = e.NewValue
        If String.IsNullOrWhiteSpace(text) Then Return
        Try
            Await thisControl.ParseDiffHtml(text)
        Catch ex As Exception
            ' The exception is logged, then rethrown to the dispatcher.
            My.Log.WriteEntry(ex.ToString(), TraceEventType.Verbose)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Counts the DifferenceText changes, so a parse can tell that a newer value has replaced its
    ''' own.
    ''' </summary>
    Private changeCount As Integer

    Public Shared ReadOnly DifferenceTextProperty As DependencyProperty = DependencyProperty.Register("DifferenceText", GetType(String), GetType(ShowDiffControl),
        New PropertyMetadata(Nothing, AddressOf DifferenceText_Changed))

    Private Async Function ParseDiffHtml(ByVal text As String) As Task
        Dim doc As New HtmlDocument()
        ' This snapshot is taken before the slow load so it can be compared afterwards.
        Dim change = changeCount
        ' Only the HTML load runs off the UI thread. The Await resumes on the UI thread, where the
        ' panels may be changed.
        Await Task.Run(Sub() doc.LoadHtml(text))
        ' Example: value A sets changeCount to 1, then value B sets it to 2 while A is still
        ' loading. A sees 1 ≠ 2 and returns, so only B's rows are shown.
        If change <> changeCount Then Return

        Dim trlist As HtmlNodeCollection = doc.DocumentNode.SelectNodes(".//tr")
        ' A diff with no rows, such as that of two identical revisions, shows nothing.
        If trlist Is Nothing Then Return
        For Each tr In trlist
            Dim leftTextBlock As TextBlock = GetTextBlock()
            Dim rightTextBlock As TextBlock = GetTextBlock()
            ' The first cell's class or colspan decides what kind of row this is.
            Dim nodeLeft As HtmlNode = tr.SelectSingleNode("./td[1]")
            ' A line-number header row: both cells hold plain labels.
            If nodeLeft.GetAttributeValue("class", "") = "diff-lineno" Then
                leftTextBlock.Text = tr.SelectSingleNode("./td[1]").InnerText
                rightTextBlock.Text = tr.SelectSingleNode("./td[2]").InnerText
                AddToStackPanel(leftTextBlock, rightTextBlock)
            Else
                Dim nodeContent As HtmlNode = tr.SelectSingleNode("./td[2]")
                ' An unchanged context line: the original text is in cell 2 and the edited copy is
                ' in cell 4.
                If nodeContent.GetAttributeValue("class", "") = "diff-context" Then
                    leftTextBlock.Text = WebUtility.HtmlDecode(nodeContent.InnerText)
                    rightTextBlock.Text = WebUtility.HtmlDecode(tr.SelectSingleNode("./td[4]").InnerText)
                    AddToStackPanel(leftTextBlock, rightTextBlock)
                Else
                    Dim nodeEdited As HtmlNode = tr.SelectSingleNode("./td[4]/div")
                    ' A deleted cell paired with an edited div is a changed line. Both sides are
                    ' built inline, so del and ins spans are highlighted within the line.
                    If nodeContent.GetAttributeValue("class", "") = "diff-deletedline" AndAlso nodeEdited IsNot Nothing Then
                        ' 即是单行修改。先把原文加进去，再加修改后文字。
                        For Each div In nodeContent.SelectSingleNode("./div").ChildNodes
                            ParseEditDetail(leftTextBlock, div)
                        Next
                        For Each div In nodeEdited.ChildNodes
                            ParseEditDetail(rightTextBlock, div)
                        Next
                        AddToStackPanel(leftTextBlock, rightTextBlock)
                    Else
                        ' A first cell spanning two columns means there is no original side, so
                        ' this is an added line. Its text is in cell 3 and is tinted as an
                        ' insertion.
                        If nodeLeft.GetAttributeValue("colspan", "") = "2" Then
                            Dim nodeAdded As HtmlNode = tr.SelectSingleNode("./td[3]/div")
                            For Each div In nodeAdded.ChildNodes
                                ParseEditDetail(rightTextBlock, div, Color.FromRgb(&HD8, &HEC, &HFF))
                            Next
                            ' An empty left block keeps the original stack aligned with the added
                            ' line.
                            AddToStackPanel(GetTextBlock(), rightTextBlock)
                        Else
                            ' Otherwise the row is a deletion only, and its text is in cell 2's
                            ' div.
                            Dim nodeOriginal = tr.SelectSingleNode("./td[2]/div")
                            For Each div In nodeOriginal.ChildNodes
                                ParseEditDetail(leftTextBlock, div, Color.FromRgb(&HFE, &HEE, &HC8))
                            Next
                            AddToStackPanel(leftTextBlock, GetTextBlock())
                        End If
                    End If
                End If
            End If
        Next
    End Function

    Private Sub ScrollViewer_ScrollChanged(ByVal sender As Object, ByVal e As ScrollChangedEventArgs)
        ' Offsets are copied to the other pane so both scroll together, back to zero too. An event
        ' that moved neither offset, such as a change of the content's size, is not mirrored.
        If e.VerticalChange <> 0.0 OrElse e.HorizontalChange <> 0.0 Then
            Dim senderScrollViewer = CType(sender, ScrollViewer)
            ' Moving the other viewer raises its own ScrollChanged. That event copies the same
            ' offsets back, which are already in place, so the two viewers do not keep moving each
            ' other.
            If LeftScrollViewer.Equals(senderScrollViewer) Then
                With RightScrollViewer
                    .ScrollToHorizontalOffset(e.HorizontalOffset)
                    .ScrollToVerticalOffset(e.VerticalOffset)
                End With
            Else
                With LeftScrollViewer
                    .ScrollToHorizontalOffset(e.HorizontalOffset)
                    .ScrollToVerticalOffset(e.VerticalOffset)
                End With
            End If
        End If
    End Sub
End Class
