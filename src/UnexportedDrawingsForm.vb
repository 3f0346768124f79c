Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Modal prompt whose DialogResult tells the caller what to do: Yes means export everything (or the
''' single export when there are no imports), Retry means export only the additions, No means exit
''' without saving, and Cancel means stay.
''' </summary>
Public Class UnexportedDrawingsForm
    Inherits Form

    'Layout is resolution-independent: every pixel measurement passes through
    'ScaleForDpi, so the dialog keeps the same proportions at any DPI.
    Private Const FormWidth As Integer = 520
    Private Const OuterPadding As Integer = 16

    ''' <summary>
    ''' trackCount and waypointCount count the items drawn or placed on the map. hasImports switches
    ''' to the two-export wording, and isLoadedAtStart adds the sentences about startup loading.
    ''' </summary>
    Public Sub New(ByVal trackCount As Integer, ByVal waypointCount As Integer,
                   ByVal hasImports As Boolean, ByVal isLoadedAtStart As Boolean)

        Text = "Unexported Map Changes"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Font = SystemFonts.MessageBoxFont

        BuildLayout(trackCount, waypointCount, hasImports, isLoadedAtStart)
    End Sub

    'Returns a logical (96-DPI) measurement scaled to the form's current DPI setting.
    Private Function ScaleForDpi(ByVal value As Integer) As Integer
        Dim dpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)
        Return CInt(value * dpi / 96.0)
    End Function

    ''' <summary>
    ''' Returns, for example, "1 track and 3 waypoints" or "2 waypoints". With both counts at zero
    ''' it returns an empty string, so it is called only when there are added items.
    ''' </summary>
    Private Shared Function DescribeContents(ByVal trackCount As Integer, ByVal waypointCount As Integer) As String
        Dim parts As New List(Of String)
        If trackCount > 0 Then
            parts.Add(trackCount.ToString & If(trackCount = 1, " track", " tracks"))
        End If
        If waypointCount > 0 Then
            parts.Add(waypointCount.ToString & If(waypointCount = 1, " waypoint", " waypoints"))
        End If
        Return String.Join(" and ", parts)
    End Function

    ''' <summary>
    ''' MaximumSize caps the label at the inner width so long text wraps, while a height of 0 leaves
    ''' the height unlimited. At 96 DPI the cap is 520 - 2 * 16 = 488 pixels.
    ''' </summary>
    Private Function NewParagraph(ByVal text As String, ByVal bottomMargin As Integer) As Label
        Return New Label With {
            .Text = text,
            .AutoSize = True,
            .UseMnemonic = False,
            .MaximumSize = New Size(ScaleForDpi(FormWidth - (2 * OuterPadding)), 0),
            .Margin = New Padding(0, 0, 0, ScaleForDpi(bottomMargin))}
    End Function

    Private Sub BuildLayout(ByVal trackCount As Integer, ByVal waypointCount As Integer,
                            ByVal hasImports As Boolean, ByVal isLoadedAtStart As Boolean)
        ' False means the prompt is only about changed imported items.
        Dim hasAddedItems As Boolean = (trackCount + waypointCount) > 0
        Dim paragraphs As New List(Of Label)

        If hasAddedItems Then
            ' Plurality counts both kinds together: 1 track plus 1 waypoint makes 2, which selects
            ' "have" and "They are".
            Dim plural As Boolean = (trackCount + waypointCount) <> 1
            paragraphs.Add(NewParagraph(
                "You have " & DescribeContents(trackCount, waypointCount) & " you drew or placed " &
                "on the map that " & If(plural, "have", "has") & " not been exported. " &
                If(plural, "They are", "It is") & " lost when PinPoint APRS closes.", 10))
        Else
            paragraphs.Add(NewParagraph(
                "You changed items that came from imported files (edited, moved or deleted them). " &
                "Those changes are lost when PinPoint APRS closes.", 10))
        End If

        ' With RightToLeft the first button added sits rightmost. Reading left to right, the
        ' buttons show as Export Everything, Export My Additions, Exit Without Saving, Cancel.
        Dim buttons As New FlowLayoutPanel With {
            .AutoSize = True,
            .WrapContents = False,
            .FlowDirection = FlowDirection.RightToLeft,
            .Dock = DockStyle.Bottom}
        Dim cancelDialogButton As New Button With {.Text = "Cancel", .AutoSize = True, .DialogResult = DialogResult.Cancel}
        Dim exitButton As New Button With {.Text = "Exit Without Saving", .AutoSize = True, .DialogResult = DialogResult.No}
        buttons.Controls.Add(cancelDialogButton)
        buttons.Controls.Add(exitButton)

        Dim defaultButton As Button
        If hasImports Then
            paragraphs.Add(NewParagraph(
                "Export Everything: saves all the tracks, areas and waypoints on the map into one file, " &
                "previously imported & modified files included. " &
                If(isLoadedAtStart, "This file then becomes the only file PinPoint APRS loads at startup to prevent " &
                "duplication, along with anything you import later. ", ""), 6))
            ' The additions-only export is offered only when there is something added to export.
            If hasAddedItems Then
                paragraphs.Add(NewParagraph(
                    "Export My Additions: saves only the tracks and waypoints you added. " &
                    If(isLoadedAtStart, "This file is added to the files PinPoint APRS loads at startup.", ""), 10))
                buttons.Controls.Add(New Button With {
                    .Text = "Export My Additions", .AutoSize = True, .DialogResult = DialogResult.Retry})
            End If
            Dim exportEverything As New Button With {
                .Text = "Export Everything", .AutoSize = True, .DialogResult = DialogResult.Yes}
            buttons.Controls.Add(exportEverything)
            defaultButton = exportEverything
            ' This question is added after the option descriptions, so it sits directly above the
            ' buttons.
            paragraphs.Add(NewParagraph("Export first?", 14))
        Else
            ' Without imports there is a single export choice, which also returns Yes.
            Dim exportButton As New Button With {.Text = "Export...", .AutoSize = True, .DialogResult = DialogResult.Yes}
            buttons.Controls.Add(exportButton)
            defaultButton = exportButton
            ' A combined count of 0 also counts as plural here and gives "them".
            Dim plural As Boolean = (trackCount + waypointCount) <> 1
            paragraphs.Add(NewParagraph(
                "Export " & If(plural, "them", "it") & " to a file first?" &
                If(isLoadedAtStart, " The file will be loaded again at startup.", ""), 14))
        End If

        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = paragraphs.Count + 1,
            .Padding = New Padding(ScaleForDpi(OuterPadding))}
        ' Counting 0 To paragraphs.Count inclusive gives Count + 1 AutoSize styles, one for each
        ' row.
        For rowNumber As Integer = 0 To paragraphs.Count
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        For paragraphNumber As Integer = 0 To paragraphs.Count - 1
            layout.Controls.Add(paragraphs(paragraphNumber), 0, paragraphNumber)
        Next
        layout.Controls.Add(buttons, 0, paragraphs.Count)

        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Controls.Add(layout)

        ' Enter chooses the export button and Escape chooses Cancel.
        AcceptButton = defaultButton
        CancelButton = cancelDialogButton
    End Sub

End Class
