' Defines JSON request bodies for a now-playing song update and a show/presenters update. Each
' payload names its own endpoint through Url under the shared base URL, and ToJson turns the
' filled-in object into body text. Field attributes fix the JSON key names and decide whether a
' field left at its default value is sent.
Imports Newtonsoft.Json

Public MustInherit Class BrApiPayloadBase
	'''<Summary>URL of endpoint that will accept this payload.</Summary>
	Public MustOverride ReadOnly Property Url As String
	Public Function ToJson() As String
		' Serializes Me, so the runtime subclass's public fields are written, not only the base
		' members.
		Return JsonConvert.SerializeObject(Me)
	End Function
End Class

Friend Class BrApiNowPlayingUpdate : Inherits BrApiPayloadBase
	Public Overrides ReadOnly Property Url As String
		Get
			Return BrApiCommon.BaseUrl + "/song/new/"
		End Get
	End Property

	''' <summary>
	''' Include-marked fields are always written, even when empty; Ignore-marked fields are dropped
	''' at their type's default, so MediaId 0, a null MediaLastModified, a StartTimeUtc of
	''' DateTime.MinValue or a Duration of 0.0 never reach the JSON.
	''' </summary>
	<JsonProperty(PropertyName:="title", DefaultValueHandling:=DefaultValueHandling.Include)>
	Public Title As String = ""
	<JsonProperty(PropertyName:="artists", DefaultValueHandling:=DefaultValueHandling.Include)>
	Public Artists As String() = {}
	<JsonProperty(PropertyName:="media_id", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public MediaId As Integer
	<JsonProperty(PropertyName:="media_updated_at", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public MediaLastModified As DateTime?
	''' <summary>
	''' TypeId is Include, so a value of 0 is still sent as "type_id": 0.
	''' </summary>
	<JsonProperty(PropertyName:="type_id", DefaultValueHandling:=DefaultValueHandling.Include)>
	Public TypeId As Integer
	<JsonProperty(PropertyName:="start", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public StartTimeUtc As DateTime
	<JsonProperty(PropertyName:="duration", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public Duration As Single
	<JsonProperty(PropertyName:="picture_file", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public ImageFilename As String
	<JsonProperty(PropertyName:="picture_hash", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public ImageHash As String
	<JsonProperty(PropertyName:="picture_b64", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public ImageDataBase64 As String

	''' <summary>
	''' Being a constant, this header name is not part of the serialized JSON body.
	''' </summary>
	Public Const IMG_UPLOAD_NEEDED_HEADER As String = "x-artwork-upload-required"
End Class

Friend Class BrApiShowPresentersUpdate : Inherits BrApiPayloadBase
	Public Overrides ReadOnly Property Url As String
		Get
			Return BrApiCommon.BaseUrl + "/show/new/"
		End Get
	End Property

	''' <summary>
	''' Reference is Include, so it is sent as JSON null when left Nothing.
	''' </summary>
	<JsonProperty(PropertyName:="reference", DefaultValueHandling:=DefaultValueHandling.Include)>
	Public Reference As String
	<JsonProperty(PropertyName:="show_title", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public ShowTitle As String
	<JsonProperty(PropertyName:="presenter_names", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public PresenterNames As String()
	<JsonProperty(PropertyName:="start", DefaultValueHandling:=DefaultValueHandling.Ignore)>
	Public StartTimeUtc As DateTime
End Class
