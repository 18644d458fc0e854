''' <summary>
''' A list box that draws each row as a 24-pixel icon on the left, a single line of text trimmed
''' with a path-style ellipsis, and a bordered progress bar under the text. Every entry in Items
''' must be an Item, because painting casts each one to it. Before a row is painted, its OnDraw
''' callback runs so that it can update the item's fields first. The constructor sets the row height
''' and creates the shared StringFormat, which Dispose releases.
''' </summary>
Class ProgressListBox
    Inherits OptimisedListBox

    Public Const TextHeight As Integer = 13
    Public Const ProgressBarHeight As Integer = 13
    Public Const IconWidth As Integer = 24

    Public StringFormat As StringFormat
    Public Class Item
        Public Text As String
        Public ProgressValue As Long
        Public ProgressMaximum As Long
        Public Icon As Bitmap
        Public Tag As Object
        ''' <summary>
        ''' Called with the item itself just before each repaint of its row, so it can refresh Text
        ''' or progress values.
        ''' </summary>
        Public OnDraw As Action(Of Item)
        Public Overrides Function ToString() As String
            Return Text
        End Function
        Public Sub New(ByVal Text As String, ByVal ProgressValue As Long, ByVal ProgressMaximum As Long, ByVal Icon As Bitmap, ByVal Tag As Object, ByVal OnDraw As Action(Of Item))
            Me.Text = Text
            Me.ProgressValue = ProgressValue
            Me.ProgressMaximum = ProgressMaximum
            Me.Icon = Icon
            Me.Tag = Tag
            Me.OnDraw = OnDraw
        End Sub
    End Class
    Public Function GetProgressBarRectangle(ItemRectangle As Rectangle) As Rectangle
        ' Example: bounds (0,0,200,…) give a bar at (26,14) with size 172x10, placed right of the
        ' icon and below the text line.
        Return New Rectangle(25 + ItemRectangle.X + 1, ItemRectangle.Y + TextHeight + 1, ItemRectangle.Width - 3 - IconWidth - 1, ProgressBarHeight - 3)
    End Function
    Public Function GetProgressBarValueRectangle(ProgressRectangle As Rectangle) As Rectangle
        ' Insets the fill inside the 1-pixel border, so a 172x10 bar gives a fill area of 169x7 at
        ' (28,16).
        Return New Rectangle(ProgressRectangle.X + 2, ProgressRectangle.Y + 2, ProgressRectangle.Width - 3, ProgressRectangle.Height - 3)
    End Function
    Public Overrides Sub OnDrawItemForeground(e As DrawItemEventArgs)
        If CType(Items.Item(e.Index), Item).OnDraw IsNot Nothing Then CType(Items.Item(e.Index), Item).OnDraw(CType(Items.Item(e.Index), Item))
        Using FontBrush As New SolidBrush(e.ForeColor)
            Using BorderPen As New Pen(e.ForeColor)
                With e.Graphics
                    .DrawString(Items.Item(e.Index).ToString, e.Font, FontBrush, New Rectangle(e.Bounds.X + IconWidth, e.Bounds.Y, e.Bounds.Width - IconWidth, TextHeight), Me.StringFormat)
                    ' The Long converts to a Boolean, so any nonzero maximum draws a bar and
                    ' zero skips it, which also keeps the division below from dividing by zero.
                    If CType(Items.Item(e.Index), Item).ProgressMaximum Then
                        Dim ProgressBarRectangle As Rectangle = GetProgressBarRectangle(e.Bounds)
                        .DrawRectangle(BorderPen, ProgressBarRectangle)
                        Dim ProgressBarValueRectangle As Rectangle = GetProgressBarValueRectangle(ProgressBarRectangle)
                        ' The multiplication happens in Long before the integer division, so a
                        ' value of 50 out of 200 on a 169-pixel area fills 8450 \ 200 = 42 pixels.
                        .FillRectangle(FontBrush, ProgressBarValueRectangle.X, ProgressBarValueRectangle.Y, CInt(ProgressBarValueRectangle.Width * CType(Items.Item(e.Index), Item).ProgressValue \ CType(Items.Item(e.Index), Item).ProgressMaximum), ProgressBarValueRectangle.Height)
                    End If
                    If CType(Items.Item(e.Index), Item).Icon IsNot Nothing Then .DrawImage(CType(Items.Item(e.Index), Item).Icon, New Rectangle(e.Bounds.X, e.Bounds.Y, IconWidth, IconWidth))
                End With
            End Using
        End Using
    End Sub
    Public Sub New()
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        ' Each row is 26 pixels tall, which fits the 13-pixel text line and the bar.
        ItemHeight = TextHeight + ProgressBarHeight
        StringFormat = New StringFormat(StringFormatFlags.NoWrap)
        ' Path-style trimming keeps the end of long text visible and puts the ellipsis in the
        ' middle.
        StringFormat.Trimming = StringTrimming.EllipsisPath
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The StringFormat is released only on the disposing path, not during finalization.
            StringFormat.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
