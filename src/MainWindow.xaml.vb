' Lets the user load a picture, pan and zoom it under a fixed 256-unit square at the canvas
' centre, and preview that square, with optional outlined text, as a 256×256 bitmap that can be
' saved as a 64×64 icon. Canvas drags, wheel zoom, slider zoom and thumbnail drags all move img
' through Canvas.Left/Top and a ScaleTransform, mirror the result in imgOffset and imgScale, and
' then call UpdatePreview. UpdatePreview maps the square into bitmap pixels, renders the crop and
' the text, and ends by calling UpdateThumbnailRect, which marks the same square on a scaled-down
' copy of the picture. The text and style handlers only change the overlay fields and then redraw.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes

Partial Public Class MainWindow
    ''' <summary>
    ''' imgScale and imgOffset mirror img's ScaleTransform and its Canvas.Left/Top, and the zoom and
    ''' pan code reads and writes both. Because the transform is a render transform with its origin
    ''' at the top-left, Canvas.Left/Top is the on-screen left and top edge of the scaled picture.
    ''' </summary>
    Private WithEvents img As New Image()
    Private selectionRect As New Rectangle()
    Private imgScale As Double = 1.0
    Private imgOffset As Point = New Point(0, 0)
    Private isDraggingCanvas As Boolean = False
    Private dragStart As Point
    Private Const SelectionSize As Integer = 256
    ''' <summary>
    ''' Position of the text's top-left inside the 256×256 preview frame, in frame units; it starts
    ''' at the frame's centre.
    ''' </summary>
    Private overlayTextPosition As Point = New Point(128, 128)
    Private isDraggingOverlayText As Boolean = False
    Private dragStartPointOverlayText As Point
    Private overlayTextColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black
    Private overlayTextFontSize As Double = 24
    Private overlayTextFontFamily As System.Windows.Media.FontFamily = New System.Windows.Media.FontFamily("Arial")
    Private overlayTextOutlineColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black
    Private overlayTextOutlineThickness As Double = 0
    Private isDraggingThumbnail As Boolean = False
    Private dragStartThumbnail As System.Windows.Point


    Private Sub sliderOutlineThickness_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' スライダーの値を取得し、紐づく変数をその値に変更
        overlayTextOutlineThickness = sliderOutlineThickness.Value

        ' CInt rounds to the nearest whole point, so the label can differ slightly from the
        ' slider's fractional value.
        OutlineSizeDisplay.Text = CInt(overlayTextOutlineThickness) & "pt"

        ' テキストが既に設定されている場合は、プレビューを更新
        UpdatePreview()
    End Sub

    Private Sub btnOutlineColor_Click(sender As Object, e As RoutedEventArgs)
        ' Colours are copied channel by channel, alpha included, between the WPF and WinForms
        ' colour types in both directions.
        Dim colorDialog As New System.Windows.Forms.ColorDialog()

        ' 初期色を変換して設定
        colorDialog.Color = System.Drawing.Color.FromArgb(
        overlayTextOutlineColor.A,
        overlayTextOutlineColor.R,
        overlayTextOutlineColor.G,
        overlayTextOutlineColor.B
    )

        ' ダイアログを表示し、選択された色を変換してoverlayTextOutlineColorに設定
        If colorDialog.ShowDialog() = Forms.DialogResult.OK Then
            overlayTextOutlineColor = System.Windows.Media.Color.FromArgb(
            colorDialog.Color.A,
            colorDialog.Color.R,
            colorDialog.Color.G,
            colorDialog.Color.B
        )

            ' テキストが既に設定されている場合は、プレビューを更新
            UpdatePreview()
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens on the current family and size, and only OK replaces both values.
    ''' </summary>
    Private Sub btnFontSelect_Click(sender As Object, e As RoutedEventArgs) Handles btnFontSelect.Click
        Dim fontDialog As New System.Windows.Forms.FontDialog()

        ' 初期フォントを設定
        fontDialog.Font = New System.Drawing.Font(overlayTextFontFamily.Source, CSng(overlayTextFontSize))

        ' ダイアログを表示し、選択されたフォントを取得してoverlayTextFontFamilyとoverlayTextFontSizeに設定
        If fontDialog.ShowDialog() = Forms.DialogResult.OK Then
            ' Only the family name and the size are taken from the dialog; style and weight are
            ' not, and the text is always drawn Normal.
            overlayTextFontFamily = New System.Windows.Media.FontFamily(fontDialog.Font.Name)
            overlayTextFontSize = fontDialog.Font.Size

            ' テキストが既に設定されている場合は、プレビューを更新
            UpdatePreview()
        End If
    End Sub

    Private Sub btnSelectColor_Click(sender As Object, e As RoutedEventArgs)
        Dim colorDialog As New System.Windows.Forms.ColorDialog()

        ' 初期色を変換して設定
        colorDialog.Color = System.Drawing.Color.FromArgb(
        overlayTextColor.A,
        overlayTextColor.R,
        overlayTextColor.G,
        overlayTextColor.B
    )

        ' ダイアログを表示し、選択された色を変換してoverlayTextColorに設定
        If colorDialog.ShowDialog() = Forms.DialogResult.OK Then
            overlayTextColor = System.Windows.Media.Color.FromArgb(
            colorDialog.Color.A,
            colorDialog.Color.R,
            colorDialog.Color.G,
            colorDialog.Color.B
        )

            ' テキストが既に設定されている場合は、プレビューを更新
            UpdatePreview()
        End If
    End Sub

    Private Sub sliderFontSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' スライダーの値を取得し、紐づく変数をその値に変更
        overlayTextFontSize = sliderFontSize.Value

        ' Same rounding as the outline label.
        fontSizeDisplay.Text = CInt(overlayTextFontSize) & "pt"

        ' テキストが既に設定されている場合は、プレビューを更新
        UpdatePreview()
    End Sub

    Private Sub previewImage_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' With no visible text there is nothing to move, so no drag starts.
        If (overlayTextBox.Text.Trim() = "") Then
            Return
        End If

        isDraggingOverlayText = True
        ' Capturing the mouse keeps MouseMove and MouseUp arriving here even when the cursor
        ' leaves previewImage during the drag.
        dragStartPointOverlayText = e.GetPosition(previewImage)
        previewImage.CaptureMouse()
    End Sub

    Private Sub previewImage_MouseMove(sender As Object, e As MouseEventArgs)
        If isDraggingOverlayText Then
            Dim current As Point = e.GetPosition(previewImage)

            ' The movement since the last event is added straight to overlayTextPosition, in
            ' previewImage's own coordinates.
            Dim x As Double = current.X - dragStartPointOverlayText.X
            Dim y As Double = current.Y - dragStartPointOverlayText.Y

            overlayTextPosition.X += x
            overlayTextPosition.Y += y

            ' Resetting the start point each step makes every delta incremental, so the text
            ' follows the cursor without accumulating error.
            dragStartPointOverlayText = current

            UpdatePreview()

        End If
    End Sub

    ''' <summary>
    ''' Ends the drag whether or not one was in progress.
    ''' </summary>
    Private Sub previewImage_MouseUp(sender As Object, e As MouseButtonEventArgs)
        isDraggingOverlayText = False
        previewImage.ReleaseMouseCapture()
    End Sub


    ''' <summary>
    ''' Wires the canvas, thumbnail, preview and control events, and places img and selectionRect on
    ''' the canvas.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' キャンバスに画像と選択枠を追加
        canvasArea.Children.Add(img)
        ' Added after img, so the selection square is drawn on top of the picture.
        canvasArea.Children.Add(selectionRect)

        selectionRect.Width = SelectionSize
        selectionRect.Height = SelectionSize

        selectionRect.Stroke = Brushes.Red
        selectionRect.StrokeThickness = 2
        selectionRect.Fill = New SolidColorBrush(Color.FromArgb(30, 255, 0, 0)) ' 半透明
        ' Without this, presses on the square would hit the rectangle instead of the canvas, and
        ' panning from inside the square would not start.
        selectionRect.IsHitTestVisible = False ' マウスイベントを透過

        AddHandler btnLoadImage.Click, AddressOf BtnLoadImage_Click
        AddHandler sliderZoom.ValueChanged, AddressOf SliderZoom_ValueChanged
        AddHandler btnSaveIcon.Click, AddressOf BtnSaveIcon_Click
        AddHandler canvasArea.MouseDown, AddressOf Canvas_MouseDown
        AddHandler canvasArea.MouseMove, AddressOf Canvas_MouseMove
        AddHandler canvasArea.MouseUp, AddressOf Canvas_MouseUp
        AddHandler canvasArea.MouseWheel, AddressOf Canvas_MouseWheel

        AddHandler thumbnailRect.MouseDown, AddressOf ThumbnailRect_MouseDown
        AddHandler thumbnailRect.MouseMove, AddressOf ThumbnailRect_MouseMove
        AddHandler thumbnailRect.MouseUp, AddressOf ThumbnailRect_MouseUp

        AddHandler previewImage.MouseDown, AddressOf previewImage_MouseDown
        AddHandler previewImage.MouseMove, AddressOf previewImage_MouseMove
        AddHandler previewImage.MouseUp, AddressOf previewImage_MouseUp

        AddHandler btnSelectColor.Click, AddressOf btnSelectColor_Click
        AddHandler sliderFontSize.ValueChanged, AddressOf sliderFontSize_ValueChanged
        AddHandler overlayTextBox.TextChanged, Sub() UpdatePreview()

        thumbnailRect.Cursor = Cursors.SizeAll

        ' ActualWidth and ActualHeight are still 0 before layout, so centring waits for Loaded.
        AddHandler Loaded, Sub() CenterSelectionRect()
    End Sub

    Private Sub BtnLoadImage_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "画像ファイル|*.png;*.jpg;*.bmp"
        If dlg.ShowDialog() = True Then
            ' Loading resets zoom and pan so that the picture's top-left sits at the canvas origin
            ' at 100%.
            img.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(dlg.FileName))
            imgScale = 1.0
            imgOffset = New Point(0, 0)
            img.RenderTransform = New ScaleTransform(imgScale, imgScale)
            Canvas.SetLeft(img, imgOffset.X)
            Canvas.SetTop(img, imgOffset.Y)
            ' Moves the slider and its percent back to 100% with the new picture's scale.
            sliderZoom.Value = imgScale
            ' Re-centres the square in case the canvas size has changed since Loaded.
            CenterSelectionRect()
            UpdatePreview() ' プレビュー初期化
            ' The thumbnail shares the same source; UpdatePreview has already placed the thumbnail
            ' rectangle.
            thumbnailImage.Source = img.Source
        End If
    End Sub

    ' スライダーによるズーム
    Private Sub SliderZoom_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' Without a picture there is nothing to reposition, and the percent label is left
        ' unchanged.
        If img.Source Is Nothing Then Return
        Dim oldScale As Double = imgScale
        Dim newScale As Double = sliderZoom.Value
        ' ズーム中心はキャンバスの中心
        Dim center As Point = New Point(canvasArea.ActualWidth / 2, canvasArea.ActualHeight / 2)
        ' キャンバス座標系での中心位置
        Dim oldLeft = Canvas.GetLeft(img)
        Dim oldTop = Canvas.GetTop(img)
        ' pinX/pinY is the distance from the image's left and top edges to the canvas centre;
        ' scaling that distance by newScale/oldScale keeps the same image point under the centre.
        ' Example: centre 400, left 100, zoom 1 to 2 gives 400 − 300×2 = −200.
        Dim pinX As Double = (center.X - oldLeft)
        Dim pinY As Double = (center.Y - oldTop)
        ' ズーム後の新しいオフセットを計算
        Dim newLeft As Double = center.X - (pinX * (newScale / oldScale))
        Dim newTop As Double = center.Y - (pinY * (newScale / oldScale))
        ' When the wheel handler sets the slider, it has already stored the new scale, so the
        ' ratio here is 1 and the image is not shifted a second time.
        imgScale = newScale
        img.RenderTransform = New ScaleTransform(imgScale, imgScale)
        Canvas.SetLeft(img, newLeft)
        Canvas.SetTop(img, newTop)
        imgOffset = New Point(newLeft, newTop)
        UpdatePreview()
        ' Only this handler updates the percent label; wheel zoom reaches it by setting
        ' sliderZoom.Value.
        zoomPercentText.Text = CInt(imgScale * 100) & "%"
    End Sub

    ''' <summary>
    ''' Saving needs a current preview, so nothing happens while no crop is shown.
    ''' </summary>
    Private Sub BtnSaveIcon_Click(sender As Object, e As RoutedEventArgs)
        If previewImage.Source Is Nothing Then Return
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "アイコンファイル|*.ico"
        dlg.FileName = "output.ico"
        If dlg.ShowDialog() = True Then
            ' previewImage.SourceはImage.Sourceタイプなので、BitmapSourceにキャスト
            Dim bmpSrc As BitmapSource = CType(previewImage.Source, BitmapSource)
            ' リサイズ（高品質で64x64に縮小）
            Dim resized = New TransformedBitmap(bmpSrc, New ScaleTransform(64 / bmpSrc.PixelWidth, 64 / bmpSrc.PixelHeight))
            ' System.Drawing.Bitmapに変換
            Dim pngEncoder As New PngBitmapEncoder()
            ' The 64×64 frame is PNG-encoded into memory so that a System.Drawing.Bitmap can be
            ' built from it for IconConverter.
            pngEncoder.Frames.Add(BitmapFrame.Create(resized))
            ' The nested Using disposes the GDI+ bitmap before its stream; a Bitmap read from a
            ' stream needs that stream to stay open for the bitmap's whole life.
            Using ms As New IO.MemoryStream()
                pngEncoder.Save(ms)
                ms.Position = 0
                Using bmp As New System.Drawing.Bitmap(ms)
                    ' アイコン保存
                    IconConverter.SaveAsIcon(bmp, dlg.FileName)
                End Using
            End Using
            ' Shown only after SaveAsIcon returns; any exception it throws skips this message.
            MessageBox.Show("アイコン保存完了")
        End If
    End Sub

    ''' <summary>
    ''' A press anywhere on the canvas starts a pan, including on the selection square, which
    ''' ignores hit tests.
    ''' </summary>
    Private Sub Canvas_MouseDown(sender As Object, e As MouseButtonEventArgs)
        isDraggingCanvas = True
        dragStart = e.GetPosition(canvasArea)
        canvasArea.CaptureMouse()
    End Sub

    Private Sub Canvas_MouseMove(sender As Object, e As MouseEventArgs)
        If isDraggingCanvas Then
            Dim current As Point = e.GetPosition(canvasArea)
            Dim xDelta As Double = current.X - dragStart.X
            Dim yDelta As Double = current.Y - dragStart.Y
            ' The proposed offset is clamped so that the canvas centre always stays inside the
            ' scaled picture. Example: canvas 800 wide, picture 1000 wide at scale 1 gives a left
            ' range of −600 to 400.
            Dim newOffsetX As Double = imgOffset.X + xDelta
            Dim newOffsetY As Double = imgOffset.Y + yDelta
            ' Without a picture the width is 0, so the range collapses to the single point
            ' canvas-centre.
            Dim imgW As Double = If(img.Source IsNot Nothing, img.Source.Width * imgScale, 0)
            Dim imgH As Double = If(img.Source IsNot Nothing, img.Source.Height * imgScale, 0)
            Dim minOffsetX = canvasArea.ActualWidth / 2 - imgW
            Dim maxOffsetX = canvasArea.ActualWidth / 2
            Dim minOffsetY = canvasArea.ActualHeight / 2 - imgH
            Dim maxOffsetY = canvasArea.ActualHeight / 2
            imgOffset.X = Math.Min(maxOffsetX, Math.Max(minOffsetX, newOffsetX))
            imgOffset.Y = Math.Min(maxOffsetY, Math.Max(minOffsetY, newOffsetY))
            Canvas.SetLeft(img, imgOffset.X)
            Canvas.SetTop(img, imgOffset.Y)
            ' The part of the movement lost to clamping is added back into dragStart, so the
            ' picture stays pinned to the same spot under the cursor. Example: at the 400 limit a
            ' further 50 px drag leaves dragStart 50 behind, and the picture only moves again once
            ' the cursor returns those 50 px.
            dragStart.X = current.X - (newOffsetX - imgOffset.X)
            dragStart.Y = current.Y - (newOffsetY - imgOffset.Y)
            UpdatePreview()
        End If
    End Sub

    Private Sub Canvas_MouseUp(sender As Object, e As MouseButtonEventArgs)
        isDraggingCanvas = False
        canvasArea.ReleaseMouseCapture()
    End Sub

    Private Sub Canvas_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        If img.Source Is Nothing Then Return
        Dim oldScale As Double = imgScale
        ' Each wheel notch multiplies or divides the scale by 1.1 whatever the size of Delta, and
        ' the result is then held inside the slider's range.
        Dim newScale As Double = If(e.Delta > 0, imgScale * 1.1, imgScale / 1.1)
        newScale = Math.Max(sliderZoom.Minimum, Math.Min(sliderZoom.Maximum, newScale))

        ' ズーム中心はキャンバスの中心
        Dim center As Point = New Point(canvasArea.ActualWidth / 2, canvasArea.ActualHeight / 2)
        ' キャンバス座標系での中心位置
        Dim oldLeft = Canvas.GetLeft(img)
        Dim oldTop = Canvas.GetTop(img)
        Dim pinX As Double = (center.X - oldLeft)
        Dim pinY As Double = (center.Y - oldTop)
        ' ズーム後の新しいオフセットを計算
        Dim newLeft As Double = center.X - (pinX * (newScale / oldScale))
        Dim newTop As Double = center.Y - (pinY * (newScale / oldScale))

        ' imgScale must be stored before the slider is set, so the nested SliderZoom_ValueChanged
        ' sees a ratio of 1 and only refreshes the label and the preview.
        imgScale = newScale
        sliderZoom.Value = imgScale
        img.RenderTransform = New ScaleTransform(imgScale, imgScale)
        Canvas.SetLeft(img, newLeft)
        Canvas.SetTop(img, newTop)
        imgOffset = New Point(newLeft, newTop)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Applies the same bounds as a canvas drag to the current offset: the canvas centre must lie
    ''' within the scaled picture.
    ''' </summary>
    Private Sub ClampImgOffset()
        If img.Source Is Nothing Then Return
        Dim imgW As Double = img.Source.Width * imgScale
        Dim imgH As Double = img.Source.Height * imgScale
        Dim minOffsetX = canvasArea.ActualWidth / 2 - imgW
        Dim maxOffsetX = canvasArea.ActualWidth / 2
        Dim minOffsetY = canvasArea.ActualHeight / 2 - imgH
        Dim maxOffsetY = canvasArea.ActualHeight / 2
        imgOffset.X = Math.Min(maxOffsetX, Math.Max(minOffsetX, imgOffset.X))
        imgOffset.Y = Math.Min(maxOffsetY, Math.Max(minOffsetY, imgOffset.Y))
        Canvas.SetLeft(img, imgOffset.X)
        Canvas.SetTop(img, imgOffset.Y)
    End Sub

    ''' <summary>
    ''' Both the selection square and the zoom pivot sit at this canvas centre.
    ''' </summary>
    Private Function GetSelectionCenter() As Point
        Return New Point(canvasArea.ActualWidth / 2, canvasArea.ActualHeight / 2)
    End Function

    Private Sub CenterImageOn(center As Point)
        Dim newLeft As Double = center.X - (center.X - Canvas.GetLeft(img)) * imgScale
        Dim newTop As Double = center.Y - (center.Y - Canvas.GetTop(img)) * imgScale
        imgOffset = New Point(newLeft, newTop)
        Canvas.SetLeft(img, imgOffset.X)
        Canvas.SetTop(img, imgOffset.Y)
    End Sub

    ''' <summary>
    ''' Uses the canvas's current size, so it has to run after layout, as the Loaded handler does.
    ''' </summary>
    Private Sub CenterSelectionRect()
        ' キャンバスの中心にselectionRectを配置
        Canvas.SetLeft(selectionRect, (canvasArea.ActualWidth - SelectionSize) / 2)
        Canvas.SetTop(selectionRect, (canvasArea.ActualHeight - SelectionSize) / 2)
    End Sub

    Private Sub UpdatePreview()
        If img.Source Is Nothing Then
            previewImage.Source = Nothing
            Return
        End If
        ' Renders the crop under the selection square, plus the overlay text, into a 256×256
        ' bitmap shown in previewImage, then refreshes the thumbnail marker.
        Dim bmpSrc As BitmapSource = CType(img.Source, BitmapSource)
        Dim imgLeft As Double = Canvas.GetLeft(img)
        Dim imgTop As Double = Canvas.GetTop(img)
        Dim selCenterX As Double = canvasArea.ActualWidth / 2
        Dim selCenterY As Double = canvasArea.ActualHeight / 2
        ' Canvas units per bitmap pixel: imgScale times 96 over the file's DPI, as img shows
        ' the picture at its DPI. At 96 DPI this is imgScale.
        Dim scaleX As Double = imgScale * bmpSrc.Width / bmpSrc.PixelWidth
        Dim scaleY As Double = imgScale * bmpSrc.Height / bmpSrc.PixelHeight

        ' The selection's top-left (canvas centre minus half of the 256 square) is converted into
        ' image pixels. Example: left -100, scale 2 at 96 DPI gives (200 - 128 + 100) / 2 = 86.
        Dim selectionLeft As Double = (selCenterX - SelectionSize / 2 - imgLeft) / scaleX
        Dim selectionTop As Double = (selCenterY - SelectionSize / 2 - imgTop) / scaleY

        ' ピクセル単位で切り取り範囲を計算
        Dim w As Double = SelectionSize / scaleX
        ' w and h are the square's size in bitmap pixels. Example: 256 / 2 = 128 at scale 2 and 96
        ' DPI.
        Dim h As Double = SelectionSize / scaleY

        ' 結果をIntに変換
        Dim cropX As Integer = Math.Max(0, CInt(selectionLeft))
        ' A negative left or top means the square overhangs the picture on that side, so the crop
        ' starts at 0.
        Dim cropY As Integer = Math.Max(0, CInt(selectionTop))

        ' Trims the crop by the selection's overhang past the bitmap's left and top edges, and at
        ' the bitmap's right and bottom edges.
        Dim cropWidth As Integer = CInt(Math.Min(w + Math.Min(0, selectionLeft), bmpSrc.PixelWidth - cropX))
        Dim cropHeight As Integer = CInt(Math.Min(h + Math.Min(0, selectionTop), bmpSrc.PixelHeight - cropY))

        ' Zero or negative size means the square lies wholly outside the picture; the preview is
        ' cleared, and the thumbnail is not refreshed on this path.
        If cropWidth <= 0 Or cropHeight <= 0 Then
            previewImage.Source = Nothing
            Return
        End If

        ' クリッピング
        Dim cropped As New CroppedBitmap(bmpSrc, New Int32Rect(cropX, cropY, cropWidth, cropHeight))

        ' テキストとともにDrawingVisualにプロット
        Dim dv As New DrawingVisual()
        Using dc = dv.RenderOpen()
            dc.DrawRectangle(System.Windows.Media.Brushes.Transparent, Nothing, New System.Windows.Rect(0, 0, SelectionSize, SelectionSize))
            ' Where the square overhangs the picture, the crop is drawn that far in from the
            ' frame's edge. Example: selectionLeft −78 at scale 1 gives x 78 and crop width 256 −
            ' 78 = 178.
            Dim overhangX As Integer = CInt(Math.Max(0, -selectionLeft) * scaleX)
            Dim overhangY As Integer = CInt(Math.Max(0, -selectionTop) * scaleY)
            ' Cropped pixels are scaled back up by scaleX and scaleY, so a full crop fills the
            ' frame: 128 image pixels at scale 2 and 96 DPI give 256.
            Dim imageRect As New System.Windows.Rect(
            overhangX,
            overhangY,
            cropWidth * scaleX,
            cropHeight * scaleY)
            dc.DrawImage(cropped, imageRect)

            ' The text is laid out with the window's PixelsPerDip so that glyphs are sized for the
            ' current monitor DPI.
            If Not String.IsNullOrWhiteSpace(overlayTextBox.Text) Then
                ' テキストを表示する処理
                Dim text = New FormattedText(
                    overlayTextBox.Text,  ' 表示するテキスト
                    System.Globalization.CultureInfo.CurrentCulture,  ' カルチャ情報
                    System.Windows.FlowDirection.LeftToRight,  ' テキストの流れる方向（左から右）
                    New System.Windows.Media.Typeface(overlayTextFontFamily, System.Windows.FontStyles.Normal, System.Windows.FontWeights.Normal, System.Windows.FontStretches.Normal),  ' フォント情報
                    overlayTextFontSize,  ' フォントサイズ
                    New System.Windows.Media.SolidColorBrush(overlayTextColor),  ' テキストの色
                    VisualTreeHelper.GetDpi(Me).PixelsPerDip  ' DPI設定
                )

                ' 縁取りテキストの描画
                If overlayTextOutlineThickness > 0 Then
                    ' The outline is stroked from the text's geometry before the fill is drawn, so
                    ' the fill covers the inner half of the stroke and only the outer half shows.
                    Dim geometry = text.BuildGeometry(overlayTextPosition)
                    Dim outlinePen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(overlayTextOutlineColor), overlayTextOutlineThickness)
                    ' Round joins stop long spikes at sharp glyph corners when the pen is thick.
                    outlinePen.LineJoin = PenLineJoin.Round
                    dc.DrawGeometry(Nothing, outlinePen, geometry)
                End If

                ' テキストの描画
                dc.DrawText(text, overlayTextPosition)
            End If
        End Using

        ' At 96 DPI one frame unit is one pixel, so the output is exactly 256×256 pixels, the size
        ' of the selection square.
        Dim rtb As New RenderTargetBitmap(SelectionSize, SelectionSize, 96, 96, PixelFormats.Pbgra32)
        rtb.Render(dv)
        previewImage.Source = rtb

        ' Called only after a successful render, so the thumbnail marker follows every redraw that
        ' produces a preview.
        UpdateThumbnailRect()
    End Sub

    Private Sub UpdateThumbnailRect()
        If img.Source Is Nothing Then
            thumbnailRect.Visibility = Visibility.Hidden
            Return
        End If
        thumbnailRect.Visibility = Visibility.Visible
        ' In canvas units at scale 1, as img and thumbnailImage show it, not in pixels.
        Dim origW As Double = img.Source.Width
        Dim origH As Double = img.Source.Height
        Dim canvasW As Double = thumbnailCanvas.Width ' サムネイルキャンバスのサイズ
        Dim canvasH As Double = thumbnailCanvas.Height ' サムネイルキャンバスのサイズ
        ' The picture is fitted uniformly and centred in the thumbnail canvas. Example: a 200×150
        ' canvas and an 800×400 picture give scale 0.25, a 200×100 picture and offsetY 25.
        Dim scaleThumb As Double = Math.Min(canvasW / origW, canvasH / origH)
        ' 画像の描画位置（中央寄せのオフセット）を計算
        Dim displayW As Double = origW * scaleThumb
        Dim displayH As Double = origH * scaleThumb
        Dim offsetX As Double = (canvasW - displayW) / 2
        Dim offsetY As Double = (canvasH - displayH) / 2
        ' キャンバス中央の座標を取得
        Dim selCenterX As Double = canvasArea.ActualWidth / 2
        Dim selCenterY As Double = canvasArea.ActualHeight / 2
        ' 画像座標系での選択枠の左上座標を計算
        Dim selectionLeft As Double = (selCenterX - SelectionSize / 2 - Canvas.GetLeft(img)) / imgScale
        Dim selectionTop As Double = (selCenterY - SelectionSize / 2 - Canvas.GetTop(img)) / imgScale
        ' 切り取り領域サイズ
        Dim w As Double = SelectionSize / imgScale
        Dim h As Double = SelectionSize / imgScale
        ' サムネイルキャンバス上でのRectangleの位置と大きさ
        Dim rectX As Double = offsetX + (selectionLeft * scaleThumb)
        Dim rectY As Double = offsetY + (selectionTop * scaleThumb)
        Dim rectW As Double = w * scaleThumb
        Dim rectH As Double = h * scaleThumb
        ' クランプ（サムネイル矩形が描画領域の左上隅を超えないように）
        If rectX < offsetX Then
            rectW -= offsetX - rectX
            rectX = offsetX
        End If
        If rectY < offsetY Then
            rectH -= offsetY - rectY
            rectY = offsetY
        End If
        ' 右下隅もクランプ
        If rectX + rectW > offsetX + displayW Then
            rectW = (offsetX + displayW) - rectX
        End If
        If rectY + rectH > offsetY + displayH Then
            rectH = (offsetY + displayH) - rectY
        End If
        ' サムネイルキャンバス上の矩形の位置とサイズを設定
        Canvas.SetLeft(thumbnailRect, rectX)
        Canvas.SetTop(thumbnailRect, rectY)
        thumbnailRect.Width = rectW
        thumbnailRect.Height = rectH
    End Sub

    Private Sub InitializeHandlers()
        AddHandler thumbnailRect.MouseDown, AddressOf ThumbnailRect_MouseDown
        AddHandler thumbnailRect.MouseMove, AddressOf ThumbnailRect_MouseMove
        AddHandler thumbnailRect.MouseUp, AddressOf ThumbnailRect_MouseUp
    End Sub

    ''' <summary>
    ''' Marking the press as handled keeps it from bubbling further to parent handlers.
    ''' </summary>
    Private Sub ThumbnailRect_MouseDown(sender As Object, e As MouseButtonEventArgs)
        isDraggingThumbnail = True
        thumbnailRect.CaptureMouse()
        e.Handled = True
    End Sub

    Private Sub ThumbnailRect_MouseMove(sender As Object, e As MouseEventArgs)
        If isDraggingThumbnail Then
            Dim pos = e.GetPosition(thumbnailCanvas)
            ' サムネイルキャンバスから、ドラッグ中のマウス位置に合わせて矩形の左上を計算
            Dim newX = pos.X - thumbnailRect.Width / 2
            Dim newY = pos.Y - thumbnailRect.Height / 2
            ' The picture is fitted uniformly and centred in the thumbnail, as in UpdateThumbnailRect.
            Dim scaleThumb As Double = Math.Min(thumbnailCanvas.ActualWidth / img.Source.Width, thumbnailCanvas.ActualHeight / img.Source.Height)
            Dim displayW As Double = img.Source.Width * scaleThumb
            Dim displayH As Double = img.Source.Height * scaleThumb
            Dim offsetX As Double = (thumbnailCanvas.ActualWidth - displayW) / 2
            Dim offsetY As Double = (thumbnailCanvas.ActualHeight - displayH) / 2
            ' サムネイル矩形が画像の描画領域内に収まるようにクランプ
            newX = Math.Max(offsetX, Math.Min(offsetX + displayW - thumbnailRect.Width, newX))
            newY = Math.Max(offsetY, Math.Min(offsetY + displayH - thumbnailRect.Height, newY))
            ' サムネイル矩形の表示位置更新
            Canvas.SetLeft(thumbnailRect, newX)
            Canvas.SetTop(thumbnailRect, newY)
            ' 矩形の中央位置を画像の描画領域に対して正規化（0～1）
            Dim normalizedCenterX = (newX + thumbnailRect.Width / 2 - offsetX) / displayW
            Dim normalizedCenterY = (newY + thumbnailRect.Height / 2 - offsetY) / displayH
            ' 正規化した位置を画像の座標（倍率1のキャンバス単位）に変換
            Dim imageX = img.Source.Width * normalizedCenterX
            Dim imageY = img.Source.Height * normalizedCenterY
            ' 画像の表示上の大きさ(ズーム後)に合わせてオフセット計算
            Dim displayCenterX = imageX * imgScale
            Dim displayCenterY = imageY * imgScale
            ' 赤枠（キャンバスの中央）に対応する画像位置になるようオフセット計算
            imgOffset.X = canvasArea.ActualWidth / 2 - displayCenterX
            imgOffset.Y = canvasArea.ActualHeight / 2 - displayCenterY
            Canvas.SetLeft(img, imgOffset.X)
            Canvas.SetTop(img, imgOffset.Y)
            UpdatePreview()
        End If
    End Sub

    ''' <summary>
    ''' Ends the thumbnail drag and marks the release as handled, matching MouseDown.
    ''' </summary>
    Private Sub ThumbnailRect_MouseUp(sender As Object, e As MouseButtonEventArgs)
        isDraggingThumbnail = False
        thumbnailRect.ReleaseMouseCapture()
        e.Handled = True
    End Sub
End Class
