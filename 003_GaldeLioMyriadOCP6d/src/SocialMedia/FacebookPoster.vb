' Posts text or an image to a Facebook user feed or to one of the user's pages through the
' Facebook Graph client, and keeps the tokens this needs. Callers set the app key and secret, then
' call GetLongLivedToken to swap a short-lived user token for a longer one. AcquirePages then
' fills and refreshes the shared page list, and Post uses that list to look up a page token by
' page ID. Images are checked by extension, scaled to fit 960 pixels, written to a temp file and
' attached as a media stream. Close deletes every temp file recorded along the way.
Imports Facebook
Imports System.Reflection
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadDatabaseCore6

Namespace SocialMedia
	Public Class FacebookPoster
		'	https://developers.facebook.com/docs/graph-api/photo-uploads
		Private Const FB_MAX_IMG_SIZE As Integer = 960
		Private Const MAX_PAGE_TOKENS As Integer = 100

		Private _LastError As String = ""
		Private _ConsumerKey As String = ""
		Private _ConsumerSecret As String = ""
		Private _UserAccessToken As String = ""
		''' <summary>
		''' Starts as the construction time, so the user token reads as expiring at once until
		''' GetLongLivedToken sets a real expiry.
		''' </summary>
		Private _UserTokenExpiryDateUtc As Date = Microsoft.VisualBasic.Now.ToUniversalTime()
		Private _AuthRegKey As String = ""
		''' <summary>
		''' Shared by AcquirePages, which merges into it, and Post, which looks up page tokens in
		''' it; the UserPages property hands out this same list.
		''' </summary>
		Private _UserPages As New List(Of MyriadDatabaseCore6.OCP.SocialMedia.FacebookPageDescriptor)
		''' <summary>
		''' Every temp image path written by FillImageParameters is added here, and only Close
		''' removes those files.
		''' </summary>
		Private _TempFiles As New List(Of String)
		Private _LastPageID As Long
		Private _Permissions As String = ""

		Public Property LastError As String
			Get
				Return _LastError
			End Get
			Set(value As String)
				_LastError = value
			End Set
		End Property
		Public Property ConsumerKey() As String
			Get
				Return _ConsumerKey
			End Get
			Set(value As String)
				_ConsumerKey = value
			End Set
		End Property
		Public Property ConsumerSecret As String
			Get
				Return _ConsumerSecret
			End Get
			Set(value As String)
				_ConsumerSecret = value
			End Set
		End Property
		Public Property UserAccessToken() As String
			Get
				Return _UserAccessToken
			End Get
			Set(value As String)
				_UserAccessToken = value
			End Set
		End Property

		Public Sub New()
		End Sub
		ReadOnly Property AuthTokenExpiryDateUtc As Date
			Get
				Return _UserTokenExpiryDateUtc
			End Get
		End Property
		Public Sub Initialise(Optional ByRef Permissions As String = "")
			_Permissions = Permissions
		End Sub

		''' <summary>
		''' Takes no action with the window and always returns False.
		''' </summary>
		Public Function Authenticate(parent As Windows.Window) As Boolean
			___BRDebug.EnterMethod2(DebugMode.Verbose, "", "Authenticate", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 60)
			___BRDebug.ExitMethod2(DebugMode.Verbose, "Cannot authenticate in Daemon mode", "Authenticate", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 63)
			Return False
		End Function
		''' <summary>
		''' A page counts as valid only if it is not Nothing, its ID is numeric and above zero, and
		''' its stored UTC expiry, turned into local time, is later than now.
		''' </summary>
		Public Function HasValidPageToken(page As MyriadDatabaseCore6.OCP.SocialMedia.FacebookPageDescriptor) As Boolean
			___BRDebug.EnterMethod2(DebugMode.Verbose, "", "HasValidPageToken", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 101)
			If (page Is Nothing) Then
				Return False
			ElseIf (IsNumeric(page.PageId) = False) Then
				Return False
			ElseIf (CDec(page.PageId) <= 0) Then
				___BRDebug.ExitMethod2(DebugMode.Verbose, String.Format("No page token for page ID {0}", page.PageId), "HasValidPageToken", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 112)
				Return False
			Else
				___BRDebug.ExitMethod2(DebugMode.Verbose, String.Format("Page token for page ID {0} expires {1}", page.PageId, page.ExpiryDateUtc.ToLocalTime), "HasValidPageToken", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 116)
				Return (page.ExpiryDateUtc.ToLocalTime > Now)
			End If
		End Function
		''' <summary>
		''' Sends the app key, secret and short token to the oauth exchange endpoint and reads the
		''' returned JSON one property at a time. Any property other than access_token and
		''' expires_in is ignored.
		''' </summary>
		Public Sub GetLongLivedToken(shortToken As String)
			Dim client = New Facebook.FacebookClient()
			Dim result = client.Get(String.Format("oauth/access_token?grant_type=fb_exchange_token&client_id={0}&client_secret={1}&fb_exchange_token={2}", ConsumerKey, ConsumerSecret, shortToken))

			Dim obj = Newtonsoft.Json.Linq.JObject.Parse(result.ToString)
			Dim fProcessed As Boolean
			For Each prop In obj.Children
				Dim jProp As JProperty = prop
				Select Case jProp.Name
					Case "access_token"
						UserAccessToken = jProp.Value

					Case "expires_in"
						fProcessed = True
						' expires_in is a count of seconds from now; for example 5184000 seconds
						' sets the expiry 60 days ahead of the current UTC time.
						_UserTokenExpiryDateUtc = Date.UtcNow().AddSeconds(Val(jProp.Value.Value(Of Decimal)))
				End Select
			Next
			' If the response has no expires_in, the expiry is set 123 years ahead of the local
			' time.
			If (fProcessed = False) Then
				_UserTokenExpiryDateUtc = Microsoft.VisualBasic.Now.AddYears(123)
			End If
		End Sub
		''' <summary>
		''' Reads the pages the user token gives access to and brings _UserPages in line with them.
		''' Known pages get the new token and name, new pages are added, and pages missing from the
		''' reply are dropped. If the reply has no data property, the list is left as it was.
		''' </summary>
		Public Sub AcquirePages()
			___BRDebug.EnterMethod2(DebugMode.Verbose, "", "AcquirePages", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 163)

			Dim client = New Facebook.FacebookClient(UserAccessToken)
			Dim o As Object = client.Get(Of Object)(String.Format("/me/accounts?app_secret={0}", ConsumerSecret))
			Dim obj = Newtonsoft.Json.Linq.JObject.Parse(o.ToString)
			For Each prop In obj.Children
				Dim jProp As JProperty = prop
				Select Case jProp.Name
					Case "data"
						Dim nodes = jProp.Value.Children()
						Dim validPageIDs As New List(Of String)
						For Each Item As Newtonsoft.Json.Linq.JToken In nodes
							Dim page As New MyriadDatabaseCore6.OCP.SocialMedia.FacebookPageDescriptor
							page.PageId = Item.Value(Of Decimal)("id")
							page.PageName = Item.Value(Of String)("name")
							page.AccessToken = Item.Value(Of String)("access_token")
							' Every page read here gets a nominal expiry 60 days from now; it only
							' replaces a stored expiry that has already passed.
							page.ExpiryDateUtc = (Now.AddDays(60)).ToUniversalTime
							validPageIDs.Add(page.PageId)
							Dim existingPage = False
							For i = 0 To _UserPages.Count - 1
								If (_UserPages(i).PageId = page.PageId) Then
									'	Preserve extended expiry date if already set
									_UserPages(i).AccessToken = page.AccessToken
									_UserPages(i).PageName = page.PageName
									If (_UserPages(i).ExpiryDateUtc.ToLocalTime < Now) Then
										_UserPages(i).ExpiryDateUtc = page.ExpiryDateUtc
									End If
									existingPage = True
								End If
							Next
							If (existingPage = False) Then
								_UserPages.Add(page)
							End If
						Next
						'	Remove pages that we are no longer an admin for
						For i = _UserPages.Count - 1 To 0 Step -1
							If (validPageIDs.Contains(_UserPages(i).PageId) = False) Then
								_UserPages.RemoveAt(i)
							End If
						Next
				End Select
			Next
			___BRDebug.ExitMethod2(DebugMode.Verbose, "", "AcquirePages", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 234)
		End Sub
		ReadOnly Property UserPages As List(Of MyriadDatabaseCore6.OCP.SocialMedia.FacebookPageDescriptor)
			Get
				Return _UserPages
			End Get
		End Property
		''' <summary>
		''' Returns False only for an empty message or a failed image preparation; errors from the
		''' client calls are not caught. PageID defaults to zero, which posts as the user with the
		''' user token. If no stored page matches a non-zero PageID, the user token is used, but the
		''' post still goes to that page ID.
		''' </summary>
		Public Function Post(Optional ByRef Message As String = "", Optional ByRef LocalImagePath As String = "", Optional PageID As Decimal = Nothing) As Boolean
			___BRDebug.EnterMethod2(DebugMode.Verbose, "", "Post", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 246)

			If (String.IsNullOrEmpty(Message)) Then
				___BRDebug.ExitMethod2(DebugMode.Verbose, "Message is empty", "Post", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 249)
				Return False
			End If

			Dim params = New Dictionary(Of String, Object)

			Dim AccessToken = UserAccessToken
			Dim PageTokenExpiryDate As Date
			If (PageID > 0) Then
				For Each page In _UserPages
					If (CDbl(page.PageId) = CDbl(PageID)) Then
						AccessToken = page.AccessToken
						PageTokenExpiryDate = page.ExpiryDateUtc.ToLocalTime
						Exit For
					End If
				Next
			End If
			___BRDebug.Append(String.Format("Using Access token expire at {0}", PageTokenExpiryDate), DebugMode.Verbose, DebugIndent.None)

			' When the image file exists the text goes as the photo caption; otherwise it is
			' posted as a plain message and LocalImagePath is ignored.
			If (File.Exists(LocalImagePath) = True) Then
				If (FillImageParameters(LocalImagePath, Message, params) = False) Then
					___BRDebug.ExitMethod2(DebugMode.Verbose, "FillImageParameters failed.", "Post", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 273)
					Return False
				End If
				params.Add("caption", Message)
			Else
				params.Add("message", Message)
			End If

			Dim client = New Facebook.FacebookClient(AccessToken)
			' For a Decimal, Nothing equals zero, so this branch posts to the user's own photos or
			' feed.
			If (PageID = Nothing) Then
				If (File.Exists(LocalImagePath) = True) Then
					Dim obj = client.Post("/photos", params)
				Else
					Dim obj = client.Post("/me/feed", params)
				End If
			Else
				If (File.Exists(LocalImagePath) = True) Then
					Dim obj = client.Post(PageID & "/photos", params)
				Else
					Dim obj = client.Post(PageID & "/feed", params)
				End If
			End If
			Post = True
			' Recorded only after the post call returns; a client exception leaves the previous
			' value in place.
			_LastPageID = PageID

			___BRDebug.ExitMethod2(DebugMode.Verbose, "", "Post", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\SocialMedia\FacebookPoster.vb", 308)
		End Function
		''' <summary>
		''' Checks only the last four characters, so ".jpeg" is rejected while ".JPG", ".png",
		''' ".gif" and ".bmp" in any case pass. Post does not call this, so callers check first if
		''' they need to.
		''' </summary>
		Public Function IsImageFormatSupported(ByRef ImagePath As String) As Boolean
			Select Case Right(ImagePath.ToUpper, 4)
				Case ".JPG"
					Return True
				Case ".PNG"
					Return True
				Case ".GIF"
					Return True
				Case ".BMP"
					Return True
			End Select
			Return False
		End Function

		''' <summary>
		''' Picks the image format and MIME type from the same four-character extension test. It
		''' then loads the file, shrinks it if needed, saves the result to a temp file, and adds the
		''' source stream plus the final width and height to params. It returns False only for an
		''' unsupported extension.
		''' </summary>
		Private Function FillImageParameters(ByRef LocalImagePath As String, ByRef ImageCaption As String, ByRef params As Dictionary(Of String, Object)) As Boolean
			___BRDebug.Append("Start " & MethodBase.GetCurrentMethod.Name, DebugMode.Verbose, DebugIndent.Increase)
			FillImageParameters = True
			Dim fbout As ImageFormat = Nothing
			Dim tfacebook As New FacebookMediaStream

			Dim sTempFile As String = ""
			Select Case Right(LocalImagePath.ToUpper, 4)
				Case ".JPG"
					fbout = ImageFormat.Jpeg
					tfacebook.ContentType = "image/jpeg"
				Case ".PNG"
					fbout = ImageFormat.Png
					tfacebook.ContentType = "image/png"
				Case ".GIF"
					fbout = ImageFormat.Gif
					tfacebook.ContentType = "image/gif"
				Case ".BMP"
					fbout = ImageFormat.Bmp
					tfacebook.ContentType = "image/bmp"
				Case Else
					FillImageParameters = False
					___BRDebug.Append("Unsupported image format (" & LocalImagePath & ")", DebugMode.Verbose, DebugIndent.None)
			End Select

			If (FillImageParameters = True) Then
				Dim photo As Image = Image.FromFile(LocalImagePath)
				' Example: a 1920x1080 image gives an x factor of 0.5 and a y factor of 1. The
				' smaller, 0.5, is used, so the image becomes 960x540.
				If ((photo.Height > FB_MAX_IMG_SIZE) Or (photo.Width > FB_MAX_IMG_SIZE)) Then
					Dim scale_factor As Double
					Dim xscale_factor As Double = 1
					Dim yscale_factor As Double = 1
					If (photo.Width > FB_MAX_IMG_SIZE) Then
						xscale_factor = FB_MAX_IMG_SIZE / photo.Width
					End If
					If (photo.Height > FB_MAX_IMG_SIZE) Then
						yscale_factor = FB_MAX_IMG_SIZE / photo.Height
					End If
					' A factor stays 1 when its dimension is within the limit, so the smaller
					' one is the one in use and both dimensions fit.
					If (xscale_factor < yscale_factor) Then
						scale_factor = xscale_factor
					Else
						scale_factor = yscale_factor
					End If
					___BRDebug.Append("Scaling image to " & Int(photo.Width * scale_factor) & "x" & Int(photo.Height * scale_factor), DebugMode.Verbose, DebugIndent.None)
					Dim thumb As Image = photo.GetThumbnailImage(CInt(photo.Width * scale_factor), CInt(photo.Height * scale_factor), AddressOf ThumbAbort, IntPtr.Zero)
					' The original is disposed before the thumbnail replaces it, so the later
					' width, height and Save calls all act on the scaled image.
					photo.Dispose()
					photo = thumb
				End If

				sTempFile = System.IO.Path.GetTempPath
				If (sTempFile.EndsWith(Path.DirectorySeparatorChar) = False) Then
					sTempFile = sTempFile & Path.DirectorySeparatorChar
				End If
				' The temp name is always "img" plus the source extension, so each call with the
				' same extension overwrites the same file and adds that path to _TempFiles again.
				sTempFile += "img" & My.Computer.FileSystem.GetFileInfo(LocalImagePath).Extension
				photo.Save(sTempFile, fbout)
				_TempFiles.Add(sTempFile)
				___BRDebug.Append("Reading file " & LocalImagePath, DebugMode.Verbose, DebugIndent.None)
				' The upload keeps the original file name, even though its bytes come from the
				' temp copy that may have been scaled.
				tfacebook.FileName = System.IO.Path.GetFileName(LocalImagePath)
				tfacebook.SetValue(New MemoryStream(File.ReadAllBytes(sTempFile)))
				params.Add("source", tfacebook)
				params.Add("width", photo.Width)
				params.Add("height", photo.Height)
				photo.Dispose()
			End If
			___BRDebug.Append("Finish " & MethodBase.GetCurrentMethod.Name, DebugMode.Verbose, DebugIndent.Decrease)
		End Function

		''' <summary>
		''' Given to GetThumbnailImage as its required abort callback.
		''' </summary>
		Private Function ThumbAbort() As Boolean
			Return True
		End Function
		ReadOnly Property LastPageID As String
			Get
				Return _LastPageID
			End Get
		End Property
		Property AuthRegKey As String
			Get
				Return _AuthRegKey
			End Get
			Set(value As String)
				' Whatever value is assigned is appended to a fixed path under HKEY_CURRENT_USER,
				' and the getter returns that full path.
				_AuthRegKey = "HKEY_CURRENT_USER\Software\PrinoVik\Utils\Facebook\" & value
				___BRDebug.Append("Set AuthRegKey - " & _AuthRegKey, DebugMode.Verbose, DebugIndent.None)
			End Set
		End Property
		''' <summary>
		''' Deletes each recorded temp file and ignores any delete error. The list is not cleared,
		''' so a later Close tries the same paths again.
		''' </summary>
		Public Sub Close()
			If (_TempFiles IsNot Nothing) Then
				For Each strFile In _TempFiles
					Try
						File.Delete(strFile)
					Catch ex As Exception
					End Try
				Next
			End If
		End Sub
	End Class
End Namespace

''' <summary>
''' Plain data holder with a title, body, image URL and optional expiry; nothing in this class reads
''' or fills it.
''' </summary>
Public Class BDotRNotificationParams
	Public Property title As String
	Public Property body As String
	Public Property imageUrl As String
	Public Property expiresAt As Date?
End Class
