' A round avatar that downloads its picture from AvatarUrl, sending ApiKey as a header, and paints
' it inside an ellipse. Setting either property starts LoadAvatarFromUrl, which consults a
' process-wide cache keyed by key and URL. If a download for that pair is already running, the
' control joins its waiting list instead of starting another. The single download runs on a worker
' thread, turns the response into a rounded bitmap, caches it, and hands it to every waiting
' control that still shows the same URL and key. Until an image exists, OnPaint draws a
' placeholder circle.
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports System.Windows.Forms

Public Class UserAvatarControl
    Inherits Control

    ''' <summary>
    ''' One client with a 20-second timeout is shared by every avatar control. The cache and the
    ''' pending loads, each with the controls waiting for it, are shared too, and both are only
    ''' touched inside SyncLock AvatarCache.
    ''' </summary>
    Private Shared ReadOnly SharedHttp As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
    ''' <summary>
    ''' Keys have the form key::url and are compared ignoring case. Entries are never removed here,
    ''' so one Image instance can be painted by many controls.
    ''' </summary>
    Private Shared ReadOnly AvatarCache As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Maps a cache key to the controls waiting on its running download. The first requester is
    ''' always in its own list.
    ''' </summary>
    Private Shared ReadOnly PendingLoads As New Dictionary(Of String, List(Of UserAvatarControl))(StringComparer.OrdinalIgnoreCase)

    Private _avatarUrl As String = ""
    Private _avatarImage As Image
    Private _apiKey As String = ""

    Public Property ApiKey As String
        Get
            Return _apiKey
        End Get
        Set(value As String)
            ' Assigning the same key again returns without reloading. Any other value restarts the
            ' load and repaints.
            If _apiKey = value Then
                Return
            End If
            _apiKey = value
            LoadAvatarFromUrl()
            Invalidate()
        End Set
    End Property

    Public Property AvatarUrl As String
        Get
            Return _avatarUrl
        End Get
        Set(value As String)
            ' The same early return applies to the URL, so re-assigning an unchanged URL does not
            ' trigger a download.
            If _avatarUrl = value Then
                Return
            End If
            _avatarUrl = value
            LoadAvatarFromUrl()
            Invalidate()
        End Set
    End Property

    Public Property AvatarImage As Image
        Get
            Return _avatarImage
        End Get
        Set(value As Image)
            ' Assigning an image directly skips the download. A later change to AvatarUrl or
            ' ApiKey replaces it, or clears it when either becomes blank.
            _avatarImage = value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        ' SupportsTransparentBackColor must be enabled before BackColor can be set to Transparent;
        ' Windows Forms rejects a transparent BackColor otherwise.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Async Sub is fire-and-forget: the setters call this, then Invalidate, and return before any
    ''' download finishes.
    ''' </summary>
    Private Async Sub LoadAvatarFromUrl()
        ' With either value blank there is nothing to request. The image is cleared and the
        ' setter's Invalidate repaints the placeholder.
        If String.IsNullOrWhiteSpace(_avatarUrl) OrElse String.IsNullOrWhiteSpace(_apiKey) Then
            _avatarImage = Nothing
            Return
        End If

        ' Key "k" with URL "u" gives the cache key "k::u", so the same URL fetched with different
        ' keys is cached separately.
        Dim cacheKey As String = _apiKey & "::" & _avatarUrl
        Dim cached As Image = Nothing
        SyncLock AvatarCache
            ' A cache hit is applied synchronously, so the Invalidate that follows in the setter
            ' already paints the image.
            If AvatarCache.TryGetValue(cacheKey, cached) Then
                _avatarImage = cached
                Return
            End If

            ' A download for this key is already running. This control waits for it and gets the
            ' image when it finishes.
            Dim waiting As List(Of UserAvatarControl) = Nothing
            If PendingLoads.TryGetValue(cacheKey, waiting) Then
                waiting.Add(Me)
                Return
            End If

            ' The starter registers itself in the list, so it receives the image through the same
            ' loop as any control that joins later.
            PendingLoads.Add(cacheKey, New List(Of UserAvatarControl) From {Me})
        End SyncLock

        ' These values are copied before the Await because the control's properties may change
        ' before the continuation runs.
        Dim targetKey = cacheKey
        Dim targetUrl = _avatarUrl
        Dim targetApiKey = _apiKey

        ' The download runs on a worker thread. What follows the Await runs on the UI thread
        ' again, after the property setter has returned.
        Try
            ' DownloadAvatar blocks, so it runs under Task.Run to keep the UI thread free.
            Dim img = Await Task.Run(Function() DownloadAvatar(targetUrl, targetApiKey))
            SyncLock AvatarCache
                ' The entry is still present here, because only the control that added it removes
                ' it. Later requesters join the list rather than replacing it.
                Dim waiting = PendingLoads(targetKey)
                PendingLoads.Remove(targetKey)
                ' A null result caches nothing, so waiting controls keep their current image and a
                ' later property change retries the download.
                If img IsNot Nothing Then
                    AvatarCache(targetKey) = img
                    ' The properties may have changed while the download ran. The image is still
                    ' cached, but it is only applied to a control that still shows the same URL
                    ' and key.
                    For Each targetControl In waiting
                        If targetControl._avatarUrl = targetUrl AndAlso targetControl._apiKey = targetApiKey Then
                            targetControl._avatarImage = img
                            targetControl.Invalidate()
                        End If
                    Next
                End If
            End SyncLock
        Catch
            ' On any exception the pending entry is dropped so the key can be requested again.
            ' Waiting controls receive no image.
            SyncLock AvatarCache
                PendingLoads.Remove(targetKey)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Sends a blocking GET and returns Nothing for blank input or a non-success status. Otherwise
    ''' it decodes the body and returns a rounded copy.
    ''' </summary>
    Private Shared Function DownloadAvatar(url As String, apiKey As String) As Image
        If String.IsNullOrWhiteSpace(url) OrElse String.IsNullOrWhiteSpace(apiKey) Then
            Return Nothing
        End If

        Using req As New HttpRequestMessage(HttpMethod.Get, url)
            ' TryAddWithoutValidation adds the header value without format checks, so the key is
            ' sent as given.
            req.Headers.TryAddWithoutValidation("X-API-Key", apiKey)
            req.Headers.TryAddWithoutValidation("User-Agent", "TxnFlow-Client/1.0")
            ' GetResult blocks the worker thread and rethrows the original exception, including
            ' the timeout after 20 seconds. LoadAvatarFromUrl's Catch then handles it.
            Using resp = SharedHttp.SendAsync(req).GetAwaiter().GetResult()
                If Not resp.IsSuccessStatusCode Then
                    Return Nothing
                End If
                Using stream = resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                    Using rawImage = Image.FromStream(stream)
                        ' Image.FromStream needs its stream to stay open, so the image is redrawn
                        ' into a new bitmap before the stream and raw image are disposed.
                        Return ToRounded(rawImage)
                    End Using
                End Using
            End Using
        End Using
    End Function

    Private Shared Function ToRounded(source As Image) As Image
        If source Is Nothing Then
            Return Nothing
        End If

        ' A new Bitmap is 32-bit ARGB and starts fully transparent, so the area outside the
        ' clipped ellipse stays transparent.
        Dim rounded As New Bitmap(source.Width, source.Height)
        Using g = Graphics.FromImage(rounded)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            Using path As New GraphicsPath()
                path.AddEllipse(0, 0, rounded.Width, rounded.Height)
                g.SetClip(path)
                g.DrawImage(source, 0, 0, rounded.Width, rounded.Height)
            End Using
        End Using
        Return rounded
    End Function

    ''' <summary>
    ''' Paints one of three states. A loaded image is clipped to an ellipse. A set URL without an
    ''' image (loading or failed) gets a tinted circle. No URL gets a circle in the control's own
    ''' BackColor labelled "AVATAR".
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim rc = ClientRectangle
        If _avatarImage IsNot Nothing Then
            Using path As New GraphicsPath()
                path.AddEllipse(rc)
                e.Graphics.SetClip(path)
                e.Graphics.DrawImage(_avatarImage, rc)
                e.Graphics.ResetClip()
            End Using
            Return
        End If

        If Not String.IsNullOrWhiteSpace(_avatarUrl) Then
            ' The tint comes from the parent's background. Brightness above 0.55 lightens it by
            ' 0.14; anything darker is darkened by 0.06, so the circle stays distinguishable on
            ' either kind of background.
            Dim baseColor = If(Parent IsNot Nothing, Parent.BackColor, SystemColors.Control)
            Dim fill = ControlPaint.Light(baseColor, 0.14F)
            Dim avatarBg As Color = If(baseColor.GetBrightness() > 0.55F, fill, ControlPaint.Dark(baseColor, 0.06F))
            Using bg As New SolidBrush(avatarBg), pen As New Pen(ControlPaint.Dark(avatarBg, 0.1F), 1.0F)
                e.Graphics.FillEllipse(bg, rc)
                e.Graphics.DrawEllipse(pen, rc)
            End Using
            ' While loading at run time the circle carries no text. The label appears only in the
            ' designer.
            Dim text = If(DesignMode, "AVATAR", "")
            If Not String.IsNullOrWhiteSpace(text) Then
                Using fg As New SolidBrush(If(avatarBg.GetBrightness() > 0.55F, Color.FromArgb(74, 106, 129), Color.FromArgb(233, 244, 251))),
                      sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    e.Graphics.DrawString(text, Font, fg, rc, sf)
                End Using
            End If
            Return
        End If

        ' BackColor is Transparent from the constructor, so by default only the outline and the
        ' "AVATAR" text show.
        Using bg As New SolidBrush(BackColor), pen As New Pen(ControlPaint.Dark(BackColor, 0.1F), 1.0F)
            e.Graphics.FillEllipse(bg, rc)
            e.Graphics.DrawEllipse(pen, rc)
        End Using

        Dim textColor = Color.FromArgb(74, 106, 129)
        Using fg As New SolidBrush(textColor), sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            e.Graphics.DrawString("AVATAR", Font, fg, rc, sf)
        End Using
    End Sub
End Class
