''' <summary>
''' Data holders for case associates, document types, attachments, mail recipients and suspicious
''' addresses. AttachmentEntry and CaseAttachment each map a file extension, set through their type
''' property, to one of the shared Globals icons. They handle unknown input differently:
''' AttachmentEntry keeps whatever icon it already had, starting from the unknown icon, while
''' CaseAttachment resets to the unknown icon. MailRecipientList creates its three lists empty.
''' SuspiciousEmailAddress groups an address with its associate suggestions and matching names.
''' </summary>
Public Class CaseAssociate
	Public Property Type As String
	Public Property Name As String
	Public Property Email As String
	Public Property Code As String
	Public Property FullName As String
End Class

Public Class CaseDocumentType
	Public Property Selected As Boolean
	Public Property Description As String
End Class

Public Class AttachmentEntry
	Public Property Selected As Boolean
	Public Property CaseCode As String
	Public Property SaveName As String
	Public Property Name As String
	Public Property Subject As String
	Public Property FileDate As String
	Public Property FileDisplayDate As String
	''' <summary>
	''' The raw value is stored before any mapping, so the getter returns exactly what was set, in
	''' its original case, even when no icon matches.
	''' </summary>
	Public Property Type As String
		Get
			Return msType
		End Get
		Set(value As String)
			msType = value
			Try
				If (String.IsNullOrEmpty(value)) Then
					Exit Property
				End If

				' Matching is on the upper-cased value, so "jpg", "Jpg" and "JPG" all give
				' ImageIcon, while a leading dot, as in ".pdf", matches no case.
				Select Case value.ToUpper
					Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
						ListImage = Globals.ImageIcon

					Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
						ListImage = Globals.MovieIcon

					Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
						ListImage = Globals.AudioIcon

					Case "HTML", "HTM", "XML"
						ListImage = Globals.WebPageIcon

					Case "XLS", "XLSX", "CSV", "ODS"
						ListImage = Globals.ExcelIcon

					Case "MSG", "EML"
						ListImage = Globals.MailIcon

					Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
						ListImage = Globals.WordIcon


					Case "PDF"
						ListImage = Globals.PDFIcon
					Case "PPT", "PPTX", "ODP"

						ListImage = Globals.PowerpointIcon

				End Select
			Catch
			End Try
		End Set
	End Property
	Public Property VerboseType As String
	Public Property ClassCode As String
	Public Property ClassDescription As String
	Public Property FilePath As String
	''' <summary>
	''' Not created by the class, so it stays Nothing until a caller assigns a list.
	''' </summary>
	Public Property colDocumentClasses As List(Of DocumentClass)
	Public Property ActionCode As String
	Public Property ActionWorkType As String
	Public Property colWorkTypes As List(Of WorkType)
	Public Property colTemplateActions As List(Of TemplateAction)
	Public Property SelectedActionCode As Integer
	Public Property IsMainMailFile As Boolean
	Public Property TrackReference As Integer
	''' <summary>
	''' Starts at the unknown icon, which Type replaces only for a listed extension.
	''' </summary>
	Public Property ListImage As Windows.Media.Imaging.BitmapImage = Globals.UnknownIcon
	Public Property CopyFailed As Boolean = False
	Private msType As String
End Class

Public Class CaseAttachment
	Public Property Document As String
	Public Property Extension As String
	Public Property VerboseType As String
	Public Property DocumentDate As String
	Public Property DateEntered As String
	''' <summary>
	''' Held as text here, while AttachmentEntry and DocumentToOpen hold the track reference as an
	''' Integer.
	''' </summary>
	Public Property TrackReference As String
	Public Property FilePath As String
	Public Property UNCFilePath As String
	Public Property TempFilePath As String
	Public Property DiaryID As Integer
	Public Property Name As String
	Public Property DocClass As String
	Public Property ClassDescription As String
	Public Property EnteredBy As String
	Public Property AlreadyClicked As Boolean
	Public Property IsShared As Boolean
	''' <summary>
	''' Falls back to the unknown icon when no TYPE has been set, and caches that fallback in
	''' moListImage.
	''' </summary>
	Public ReadOnly Property TypeImage As Windows.Media.Imaging.BitmapImage
		Get
			If (moListImage Is Nothing) Then
				moListImage = Globals.UnknownIcon
			End If
			Return moListImage
		End Get
	End Property
	Public Property TYPE As String
		Get
			Return msType
		End Get
		Set(value As String)
			' Empty input, an unlisted extension and an exception all reset moListImage to the
			' unknown icon, so the icon follows the latest value: "xlsx" gives ExcelIcon, then
			' "zip" goes back to UnknownIcon.
			msType = value
			Try
				If (String.IsNullOrEmpty(value)) Then
					moListImage = Globals.UnknownIcon
					Exit Property
				End If

				Select Case value.ToUpper
					Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
						moListImage = Globals.ImageIcon

					Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
						moListImage = Globals.MovieIcon

					Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
						moListImage = Globals.AudioIcon

					Case "HTML", "HTM", "XML"
						moListImage = Globals.WebPageIcon

					Case "XLS", "XLSX", "CSV", "ODS"
						moListImage = Globals.ExcelIcon

					Case "MSG", "EML"
						moListImage = Globals.MailIcon

					Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
						moListImage = Globals.WordIcon

					Case "PDF"
						moListImage = Globals.PDFIcon

					Case "PPT", "PPTX", "ODP"

						moListImage = Globals.PowerpointIcon
					Case Else

						moListImage = Globals.UnknownIcon

				End Select
			Catch
				moListImage = Globals.UnknownIcon
			End Try
		End Set
	End Property
	''' <summary>
	''' Nothing until TYPE is set or TypeImage is first read.
	''' </summary>
	Private moListImage As Windows.Media.Imaging.BitmapImage = Nothing
	Private msType As String
End Class

''' <summary>
''' The words that stand for "Case", "Client" and "Associate"; the dialogs' constructors set them.
''' </summary>
Public Class LabelHelper
	Public Shared Property GlobalCaseLabel As String = "Case"
	Public Shared Property GlobalClientLabel As String = "Client"
	Public Shared Property GlobalAssociateLabel As String = "Associate"
End Class

Public Class MailRecipientList
	''' <summary>
	''' Each list is created with the object, so a new instance has three empty lists ready to add
	''' to.
	''' </summary>
	Public Property ToList As New List(Of String)
	Public Property CCList As New List(Of String)
	Public Property BCCList As New List(Of String)
End Class

Public Class WorkType
	Public Property WKCODE As String
End Class

Public Class TemplateAction
	Public Property ActionCode As String
End Class

Public Class DocumentToOpen
	Public Property sDocument As String
	Public Property nTrackReference As Integer
	Public Property nVersion As Integer
End Class

Public Class AssociateType
	Public Property TypeCode As String
	Public Property TypeDescription As String
End Class

''' <summary>
''' An existing associate suggested for an address; ChangeAssociateType sets Type.
''' </summary>
Public Class CaseAssociateSuggestion
	Public Property Type As String
	Public Property Name As String
	Public Property Code As String
	Public Property Email As String
End Class

''' <summary>
''' SearchText is the text AssociateNameListview highlights in the row.
''' </summary>
Public Class AssociateName
	Public Property Code As String
	Public Property AssociateTypeCode As String
	Public Property Name As String
	Public Property SearchText As String
End Class

Public Class SuspiciousEmailAddress
	''' <summary>
	''' Declared inside the class, so code names them as SuspiciousEmailAddress.PreferredSortOrder
	''' and SuspiciousEmailAddress.LinkedToCaseTypes.
	''' </summary>
	Public Enum PreferredSortOrder
		Ascending
		Descending
	End Enum
	Public Enum LinkedToCaseTypes
		All
		LinkedToCase
		NotLinkedToCase
	End Enum
	Public Property Address As String
	Public Property oSuggestions As List(Of CaseAssociateSuggestion)
	Public Property AssociateNames As List(Of AssociateName)
End Class
