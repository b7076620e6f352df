Imports System.IO
Imports System.Xml

Public Class AppButton
	Friend CaptionText As String
	Friend HintText As String
	Friend HintRequiredFlag As Boolean
	Friend TooltipText As String
	Friend ApplicationName As String
	Friend PathText As String
	Friend ExcludeFromPathText As String
	Friend ArgumentsText As String
	Friend ManufacturerList As ArrayList
	Friend SearchedForFlag As Boolean
	Friend CurrentVersionText As String
	Friend LatestVersionText As String

	Public Sub New(caption As String, hint As String, tooltip As String, app As String, _
			path As String, pathexclude As String, args As String, manu As ArrayList, _
			searchedFor As Boolean, currentVer As String, latestVer As String)
		Me.CaptionText = caption
		Me.HintText = hint
		Me.HintRequiredFlag = False
		Me.TooltipText = tooltip
		Me.ApplicationName = app
		Me.PathText = path
		Me.ExcludeFromPathText = pathexclude
		Me.ArgumentsText = args
		Me.ManufacturerList = manu
		Me.SearchedForFlag = searchedFor
		Me.CurrentVersionText = currentVer
		Me.LatestVersionText = latestVer

		If Me.ApplicationName.ToLower().Equals("1k2k_fleets.exe") Then
			CurrentVersionText = GetAppVersion(System.IO.Path.Combine(Me.PathText, Me.ApplicationName))
		ElseIf Me.ApplicationName.ToLower().Equals("ecuapp.exe") Then
			CurrentVersionText = GetAppVersion(System.IO.Path.Combine(Me.PathText, Me.ApplicationName))
		ElseIf Me.ApplicationName.ToLower().Equals("serviceranger.exe") Then
			CurrentVersionText = GetAppVersion(System.IO.Path.Combine(Me.PathText, Me.ApplicationName))
		ElseIf Me.ApplicationName.ToLower().Equals("etech.exe") Then
			CurrentVersionText = GetAppVersion(System.IO.Path.Combine(Me.PathText, Me.ApplicationName))
		ElseIf Me.ApplicationName.ToLower().Equals("insite.exe") Then
			CurrentVersionText = GetAppVersion(System.IO.Path.Combine(Me.PathText, Me.ApplicationName))
		ElseIf Me.ApplicationName.ToLower().Equals("dddl.exe") Then
			CurrentVersionText = GetAppVersion(System.IO.Path.Combine(Me.PathText, "dddl.ovl"))
		ElseIf Me.ApplicationName.ToLower().Equals("launchdd.exe") Then
			CurrentVersionText = GetAppVersion(System.IO.Path.Combine(Me.PathText, "drumroll.exe"))
		ElseIf Me.ApplicationName.ToLower().Equals("dlb.jar") Then
			CurrentVersionText = "Not Available"
		ElseIf Me.ApplicationName.ToLower().Equals("mwmain.exe") Then
			CurrentVersionText = GetAppVersion(System.IO.Path.Combine(Me.PathText, Me.ApplicationName))
		End If
	End Sub

	Private Function GetAppVersion(apppath As String) As String
		Dim MyFileVersionInfo As FileVersionInfo
		Dim CurrentVerNum As String = String.Empty
		' Get the file information.
		If File.Exists(apppath) Then
			MyFileVersionInfo = FileVersionInfo.GetVersionInfo(apppath)
			System.Diagnostics.Trace.WriteLine("File: " + MyFileVersionInfo.FileDescription + ControlChars.Cr + "Product Version number: " + MyFileVersionInfo.ProductVersion)
			CurrentVerNum = MyFileVersionInfo.ProductVersion
		End If

		Return CurrentVerNum
	End Function

	Public ReadOnly Property Caption() As String
		Get
			Return Me.CaptionText
		End Get
	End Property

	Public ReadOnly Property Hint() As String
		Get
			Return Me.HintText
		End Get
	End Property

	Public Property HintRequired() As Boolean
		Get
			Return Me.HintRequiredFlag
		End Get
		Set
			Me.HintRequiredFlag = Value
		End Set
	End Property

	Public ReadOnly Property Tooltip() As String
		Get
			Return Me.TooltipText
		End Get
	End Property

	Public ReadOnly Property TooltipToDisplay() As String
		Get

			If String.IsNullOrEmpty(Me.CurrentVersion) Then
				Return Me.TooltipText
			Else
				Return Me.TooltipText + " version " + Me.CurrentVersion
			End If
		End Get
	End Property

	Public ReadOnly Property Application() As String
		Get
			Return Me.ApplicationName
		End Get
	End Property

	Public Property Path() As String
		Get
			Return Me.PathText
		End Get
		Set
			Me.PathText = Value
		End Set
	End Property

	Public Property ExcludeFromPath() As String
		Get
			Return Me.ExcludeFromPathText
		End Get
		Set
			Me.ExcludeFromPathText = Value
		End Set
	End Property

	Public ReadOnly Property Arguments() As String
		Get
			Return Me.ArgumentsText
		End Get
	End Property

	Public ReadOnly Property Manufacturer() As ArrayList
		Get
			Return Me.ManufacturerList
		End Get
	End Property

	Public Property SearchedFor() As Boolean
		Get
			Return Me.SearchedForFlag
		End Get
		Set
			Me.SearchedForFlag = Value
		End Set
	End Property

	Public ReadOnly Property CurrentVersion() As String
		Get
			Return Me.CurrentVersionText
		End Get
	End Property

	Public ReadOnly Property LatestVersion() As String
		Get
			Return Me.LatestVersionText
		End Get
	End Property
End Class

''' <summary>
''' This is an encapsulation of an AppGroup from the products configuration file.
''' </summary>
Public Class AppGroup
	Friend CaptionText As String
	Friend TooltipText As String
	Friend SourceAddressList As New ArrayList()
	Friend MidIdList As New ArrayList()
	Friend AppButtonList As New ArrayList()
	''' <summary>
	''' Creates a new instance of AppGroup.
	''' </summary>
	''' <param name="caption">
	''' The string to be embedded above the buttons which provides a label
	''' </param>
	''' <param name="tooltip">
	''' The string to be embedded above the buttons which provides a tooltip
	''' </param>
	''' <param name="sa">
	''' The SA for installation from the original setup
	''' </param>
	''' <param name="mid">
	''' The MID for installation from the original setup
	''' </param>
	''' <param name="buttons">
	''' An ArrayList of AppButtons
	''' </param>
	Public Sub New(caption As String, tooltip As String, sa As ArrayList, mid As ArrayList, ByRef buttons As ArrayList)
		Me.CaptionText = caption
		Me.TooltipText = tooltip
		Me.SourceAddressList = sa
		Me.MidIdList = mid
		Me.AppButtonList = buttons
	End Sub

	''' <summary>
	''' Gets the number of AppButtons in the ArrayList.
	''' </summary>
	Public ReadOnly Property Count() As Integer
		Get
			Return Me.AppButtonList.Count
		End Get
	End Property

	''' <summary>
	''' Gets the caption to be printed on the interface
	''' </summary>
	Public ReadOnly Property Caption() As String
		Get
			Return Me.CaptionText
		End Get
	End Property

	''' <summary>
	''' Gets the tooltip to be printed on the interface.
	''' </summary>
	Public ReadOnly Property Tooltip() As String
		Get
			Return Me.TooltipText
		End Get
	End Property


	Public ReadOnly Property SAs() As ArrayList
		Get
			Return Me.SourceAddressList
		End Get
	End Property

	Public ReadOnly Property MIDs() As ArrayList
		Get
			Return Me.MidIdList
		End Get
	End Property

	''' <summary>
	''' Gets the AppButton object in the Arraylist
	''' </summary>
	''' <param name="index">The index into the ArrayList of AppButtons</param>
	Default Public ReadOnly Property Item(index As Integer) As AppButton
		Get
			Return DirectCast(Me.AppButtonList(index), AppButton)
		End Get
	End Property
End Class

''' <summary>
''' This is an encapsulation of the products configuration file.
''' </summary>
Public Class Config
	Friend ConfigDocument As New XmlDocument()
	Friend BackupDocument As New XmlDocument()
	Friend ScratchDocument As New XmlDocument()
	Friend VersionText As String
	Friend VersionNumber As Double
	Friend AppGroups As New ArrayList()
	Friend AppIconResource As Icon
	Friend CaptionText As String
	Friend AnchorGraphicImage As Image
	Friend BackgroundColorValue As Color
	Friend FullscreenEnabled As Boolean
	Friend ShutDownEnabled As Boolean
	Friend AutoUpdateEnabled As Boolean
	Friend SupportEmailAddress As String
	Friend ImagesBaseUrl As String
	Friend OnlineStoreLink As String
	Friend RotatingGraphicsList As New ArrayList()
	Friend TopButtonBackgroundImage As Image
	Friend SideButtonBackgroundImage As Image
	Friend UpdateButtonBackgroundImage As Image
	Friend UpdateButtonUnpressedImage As Image
	Friend UpdateButtonPressedImage As Image
	Friend UpdateButtonDisabledImage As Image
	Friend TopButtonUnpressedImage As Image
	Friend TopButtonPressedImage As Image
	Friend TopButtonXOffsetValue As Integer
	Friend TopButtonSeparationValue As Integer
	Friend TopButtonColorValue As Color
	Friend TopButtonFontName As String
	Friend TopButtonFontSizeText As String
	Friend TopButtonBoldEnabled As Boolean
	Friend TopButtonItalicEnabled As Boolean
	Friend TopButtonUnderlineEnabled As Boolean
	Friend TopButtonFontStyleText As String
	Friend SideButtonUnpressedImage As Image
	Friend SideButtonDisabledImage As Image
	Friend SideButtonPressedImage As Image
	Friend SideButtonYOffsetValue As Integer
	Friend SideButtonSeparationValue As Integer
	Friend SideButtonColorValue As Color
	Friend SideButtonFontName As String
	Friend SideButtonFontSizeText As String
	Friend SideButtonBoldEnabled As Boolean
	Friend SideButtonItalicEnabled As Boolean
	Friend SideButtonUnderlineEnabled As Boolean
	Friend ConfigFilePath As String
	Friend Status As StatusData
	Friend TopButtonSizeValue As Size
	Friend SideButtonSizeValue As Size
	Friend RotatingGraphicSizeValue As Size

	Public Sub New(cfgFile As String)
		ConfigFilePath = cfgFile
		Try
			Status = New StatusData(cfgFile)
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)

		End Try
	End Sub

	''' <summary>
	''' Gets the version string contained in the configuration file.
	''' </summary>
	Public ReadOnly Property Version() As String
		Get
			Return Me.VersionText
		End Get
	End Property
	''' <summary>
	''' Gets the version number contained in the configuration file.
	''' </summary>
	Public ReadOnly Property VersionNo() As Double
		Get
			Return Me.VersionNumber
		End Get
	End Property

	''' <summary>
	''' Gets the application's icon.
	''' </summary>
	Public ReadOnly Property AppIcon() As Icon
		Get
			Return Me.AppIconResource
		End Get
	End Property


	Public ReadOnly Property AppCaption() As String
		Get
			Return Me.CaptionText
		End Get
	End Property
	''' <summary>
	''' Gets or sets the image for the default anchor.
	''' </summary>
	Public Property AnchorGraphic() As Image
		Get
			Return Me.AnchorGraphicImage
		End Get
		Set
			Me.AnchorGraphicImage = Value
		End Set
	End Property

	''' <summary>
	''' Gets or sets the images for the rotating graphics.
	''' </summary>
	Public Property RotatingGraphics() As ArrayList
		Get
			Return Me.RotatingGraphicsList
		End Get
		Set
			Me.RotatingGraphicsList = Value
		End Set
	End Property

	''' <summary>
	''' Gets the background color.
	''' </summary>
	Public ReadOnly Property BackgroundColor() As Color
		Get
			Return Me.BackgroundColorValue
		End Get
	End Property

	''' <summary>
	''' Gets the fullscreen flag.
	''' </summary>
	Public ReadOnly Property Fullscreen() As Boolean
		Get
			Return Me.FullscreenEnabled
		End Get
	End Property

	''' <summary>
	''' Gets the shutdown flag.
	''' </summary>
	Public ReadOnly Property ShutDown() As Boolean
		Get
			Return Me.ShutDownEnabled
		End Get
	End Property

	''' <summary>
	''' Gets the autoUpdate flag.
	''' </summary>
	Public ReadOnly Property AutoUpdate() As Boolean
		Get
			Return Me.AutoUpdateEnabled
		End Get
	End Property

	''' <summary>
	''' Gets the support email address.
	''' </summary>
	Public ReadOnly Property SupportEmail() As String
		Get
			Return Me.SupportEmailAddress
		End Get
	End Property
	Public ReadOnly Property ImagesURL() As String
		Get
			Return Me.ImagesBaseUrl
		End Get
	End Property
	Public ReadOnly Property OnlineStoreURL() As String
		Get
			Return Me.OnlineStoreLink
		End Get
	End Property

	''' <summary>
	''' Gets the image for the top button background.
	''' </summary>
	Public ReadOnly Property TopButtonBackground() As Image
		Get
			Return Me.TopButtonBackgroundImage
		End Get
	End Property

	''' <summary>
	''' Gets the image for the side button background.
	''' </summary>
	Public ReadOnly Property SideButtonBackground() As Image
		Get
			Return Me.SideButtonBackgroundImage
		End Get
	End Property

	''' <summary>
	''' Gets the image for the update button background.
	''' </summary>
	Public ReadOnly Property UpdateButtonBackground() As Image
		Get
			Return Me.UpdateButtonBackgroundImage
		End Get
	End Property

	''' <summary>
	''' Gets the image for the update button up.
	''' </summary>
	Public ReadOnly Property updateButtonUnpressed() As Image
		Get
			Return Me.UpdateButtonUnpressedImage
		End Get
	End Property

	''' <summary>
	''' Gets the image for the update button down.
	''' </summary>
	Public ReadOnly Property updateButtonPressed() As Image
		Get
			Return Me.UpdateButtonPressedImage
		End Get
	End Property

	''' <summary>
	''' Gets the image for the update button disabled.
	''' </summary>
	Public ReadOnly Property updateButtonDisabled() As Image
		Get
			Return Me.UpdateButtonDisabledImage
		End Get
	End Property

	''' <summary>
	''' Gets the image for the top button up.
	''' </summary>
	Public ReadOnly Property TopButtonUnpressed() As Image
		Get
			Return Me.TopButtonUnpressedImage
		End Get
	End Property

	''' <summary>
	''' Gets the image for the top button down.
	''' </summary>
	Public ReadOnly Property TopButtonPressed() As Image
		Get
			Return Me.TopButtonPressedImage
		End Get
	End Property

	''' <summary>
	''' Gets the X offset of the top button.
	''' </summary>
	Public ReadOnly Property TopButtonXOffset() As Integer
		Get
			Return Me.TopButtonXOffsetValue
		End Get
	End Property
	''' <summary>
	''' Gets the separation of the top buttons.
	''' </summary>
	Public ReadOnly Property TopButtonSeparation() As Integer
		Get
			Return Me.TopButtonSeparationValue
		End Get
	End Property

	''' <summary>
	''' Gets the top button color.
	''' </summary>
	Public ReadOnly Property TopButtonColor() As Color
		Get
			Return Me.TopButtonColorValue
		End Get
	End Property
	''' <summary>
	''' Gets the top button font.
	''' </summary>
	Public ReadOnly Property TopButtonFont() As String
		Get
			Return Me.TopButtonFontName
		End Get
	End Property
	''' <summary>
	''' Gets the top button font size.
	''' </summary>
	Public ReadOnly Property TopButtonFontSize() As Integer
		Get
			Return CInt(TopButtonFontSizeText)
		End Get
	End Property
	''' <summary>
	''' Gets the top button bold flag.
	''' </summary>
	Public ReadOnly Property TopButtonBold() As Boolean
		Get
			Return Me.TopButtonBoldEnabled
		End Get
	End Property
	''' <summary>
	''' Gets the top button italic flag.
	''' </summary>
	Public ReadOnly Property TopButtonItalic() As Boolean
		Get
			Return TopButtonItalicEnabled
		End Get
	End Property
	''' <summary>
	''' Gets the top button underline flag.
	''' </summary>
	Public ReadOnly Property TopButtonUnderline() As Boolean
		Get
			Return TopButtonUnderlineEnabled
		End Get
	End Property
	''' <summary>
	''' Gets the top button font style.
	''' </summary>
	Public ReadOnly Property TopButtonFontStyle() As String
		Get
			Return TopButtonFontStyleText
		End Get
	End Property

	''' <summary>
	''' Gets the image for the side button up.
	''' </summary>
	Public ReadOnly Property SideButtonUnpressed() As Image
		Get
			Return Me.SideButtonUnpressedImage
		End Get
	End Property

	''' <summary>
	''' Gets the image for the side button disabled.
	''' </summary>
	Public ReadOnly Property SideButtonDisabled() As Image
		Get
			Return Me.SideButtonDisabledImage
		End Get
	End Property
	''' <summary>
	''' Gets the image for the side button down.
	''' </summary>
	Public ReadOnly Property SideButtonPressed() As Image
		Get
			Return Me.SideButtonPressedImage
		End Get
	End Property

	''' <summary>
	''' Gets the Y offset of the side button.
	''' </summary>
	Public ReadOnly Property SideButtonYOffset() As Integer
		Get
			Return Me.SideButtonYOffsetValue
		End Get
	End Property

	''' <summary>
	''' Gets the separation of the side buttons.
	''' </summary>
	Public ReadOnly Property SideButtonSeparation() As Integer
		Get
			Return Me.SideButtonSeparationValue
		End Get
	End Property
	''' <summary>
	''' Gets the side button color.
	''' </summary>
	Public ReadOnly Property SideButtonColor() As Color
		Get
			Return Me.SideButtonColorValue
		End Get
	End Property
	''' <summary>
	''' Gets the side button font.
	''' </summary>
	Public ReadOnly Property SideButtonFont() As String
		Get
			Return Me.SideButtonFontName
		End Get
	End Property
	''' <summary>
	''' Gets the side button font size.
	''' </summary>
	Public ReadOnly Property SideButtonFontSize() As Integer
		Get
			Return CInt(SideButtonFontSizeText)
		End Get
	End Property
	''' <summary>
	''' Gets the side button bold flag.
	''' </summary>
	Public ReadOnly Property SideButtonBold() As Boolean
		Get
			Return Me.SideButtonBoldEnabled
		End Get
	End Property
	''' <summary>
	''' Gets the side button italic flag.
	''' </summary>
	Public ReadOnly Property SideButtonItalic() As Boolean
		Get
			Return SideButtonItalicEnabled
		End Get
	End Property
	''' <summary>
	''' Gets the side button underline flag.
	''' </summary>
	Public ReadOnly Property SideButtonUnderline() As Boolean
		Get
			Return SideButtonUnderlineEnabled
		End Get
	End Property
	''' <summary>
	''' Gets the top button image size.
	''' </summary>
	Public ReadOnly Property TopButtonSize() As Size
		Get
			Return Me.TopButtonSizeValue
		End Get
	End Property
	''' <summary>
	''' Gets the side button image size.
	''' </summary>
	Public ReadOnly Property SideButtonSize() As Size
		Get
			Return Me.SideButtonSizeValue
		End Get
	End Property
	''' <summary>
	''' Gets the rotating graphic image size.
	''' </summary>
	Public ReadOnly Property RotatingGraphicSize() As Size
		Get
			Return Me.RotatingGraphicSizeValue
		End Get
	End Property

	''' <summary>
	''' Gets the number of AppGroups in the ArrayList.
	''' </summary>
	Public ReadOnly Property Count() As Integer
		Get
			Return Me.AppGroups.Count
		End Get
	End Property

	''' <summary>
	''' Gets the AppGroup object in the ArrayList
	''' </summary>
	''' <param name="index">The index into the ArrayList of AppGroups</param>
	Default Public ReadOnly Property Item(index As Integer) As AppGroup
		Get
			Return DirectCast(Me.AppGroups(index), AppGroup)
		End Get
	End Property

	''' <summary>
	''' Gets a flag that indicates whether a search should be done
	''' </summary>
	Public ReadOnly Property NeedToSearch() As Boolean
		Get
			Return Me.Status.NeedToSearch()
		End Get
	End Property

	Private Function GetConfigString(n As System.Xml.XmlElement, ByVal element As String, ByRef node As XmlNode, Optional ByVal defaultvalue As String = "") As String
		Dim rs As String

		Try
			Dim nodeList As XmlNodeList = n.GetElementsByTagName(element)

			node = nodeList.Item(0)

			If nodeList.Item(0) Is Nothing Then
				rs = defaultvalue
			Else
				rs = nodeList.Item(0).InnerText
			End If
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)
			Return defaultvalue
		End Try

		Return rs
	End Function

	Private Function ReadAppButton(ByRef n As System.Xml.XmlElement) As AppButton

		Dim ab As AppButton = Nothing
		Dim manufacturerNodes As XmlNodeList
		Dim node As XmlNode = Nothing
		Dim myManufacturer As New ArrayList()
		Try
			Dim searchedFor As Boolean = Convert.ToBoolean(GetConfigString(n, "searchedFor", Nothing, "False"))
			manufacturerNodes = n.GetElementsByTagName("manufacturer")
			For Each node In manufacturerNodes
				myManufacturer.Add(node.InnerText)
			Next

			Dim caption As String = GetConfigString(n, "caption", Nothing)
			Dim hint As String = GetConfigString(n, "hint", node, "")
			Dim tooltip As String = GetConfigString(n, "tooltip", Nothing)
			Dim appl As String = GetConfigString(n, "application", Nothing)
			Dim path As String = GetConfigString(n, "path", Nothing)
			Dim pathexclude As String = GetConfigString(n, "pathExclude", Nothing)
			Dim arguments As String = GetConfigString(n, "arguments", Nothing)
			Dim currentVer As String = GetConfigString(n, "currentVer", Nothing)
			Dim latestVer As String = GetConfigString(n, "latestVer", Nothing)
			ab = New AppButton(caption, hint, tooltip, appl, path, pathexclude, arguments, myManufacturer, searchedFor, _
				currentVer, latestVer)
			If node.Attributes.Count > 0 Then
				If node.Attributes.GetNamedItem("required").InnerText.ToLower() = "true" Then
					ab.HintRequired = True
				End If
			End If
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)
		End Try

		Return ab
	End Function


	Private Function ReadGroup(ByRef n As System.Xml.XmlElement) As AppGroup
		Dim o As XmlNode
		Dim buttons As New ArrayList()
		Dim appButtonNodes As XmlNodeList
		Dim mIDList As New ArrayList()
		Dim mIDNodes As XmlNodeList
		Dim sourceAddressList As New ArrayList()
		Dim sourceAddressNodes As XmlNodeList

		Try
			appButtonNodes = n.GetElementsByTagName("appButton")
			mIDNodes = n.GetElementsByTagName("mID")
			sourceAddressNodes = n.GetElementsByTagName("sourceAddress")
			For Each o In appButtonNodes
				buttons.Add(ReadAppButton(DirectCast(o, XmlElement)))

			Next
			For Each o In mIDNodes
				mIDList.Add(o.InnerText)
			Next
			For Each o In sourceAddressNodes
				sourceAddressList.Add(o.InnerText)
			Next
		Catch ex As Exception

			Diagnostics.Trace.Write(ex)
		End Try

		Dim caption As String = GetConfigString(n, "caption", Nothing)
		Dim tooltip As String = GetConfigString(n, "tooltip", Nothing)
		Return New AppGroup(caption, tooltip, sourceAddressList, mIDList, buttons)
	End Function

	Public Function GetConfigString(ByRef document As XmlDocument, ByVal defaultvalue As String, ByVal element As String) As String
		Return GetConfigString(document.DocumentElement, element, Nothing, defaultvalue)
	End Function

	Public Function GetConfigInteger(ByRef document As XmlDocument, ByVal defaultvalue As String, ByVal element As String) As Integer
		Return Convert.ToInt32(GetConfigString(document, defaultvalue, element))
	End Function

	Public Function GetConfigBoolean(ByRef document As XmlDocument, ByVal defaultvalue As String, ByVal element As String) As Boolean
		Return Convert.ToBoolean(GetConfigString(document, defaultvalue, element))
	End Function

	Public Function GetConfigHex(ByRef document As XmlDocument, ByVal defaultvalue As String, ByVal element As String) As Integer
		Return Convert.ToInt32(GetConfigString(document, defaultvalue, element), 16)
	End Function

	Private Function GetConfigColor(ByRef document As XmlDocument, ByVal defaultvalue As String, ByVal element As String) As Color
		Dim temp As Integer = GetConfigHex(document, defaultvalue, element)
		Dim b As Integer = temp Mod 256
		temp >>= 8
		Dim g As Integer = temp Mod 256
		temp >>= 8
		Dim r As Integer = temp Mod 256
		Return Color.FromArgb(r, g, b)
	End Function

	''' <summary>
	''' Reads an image from the resources assembly.
	''' </summary>
	''' <param name="resourceName">Name of a resource to read</param>
	''' <returns>An image object</returns>
	Private Function ReadImage(resourceName As String) As Image
		Try
			Dim myAssembly As System.Reflection.Assembly
			Dim imageStream As Stream
			myAssembly = System.Reflection.Assembly.Load("Service Portal Resources")
			imageStream = myAssembly.GetManifestResourceStream("Service_Portal_Resources." + resourceName)
			Return Image.FromStream(imageStream)
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)
		End Try
		Return Nothing

	End Function


	''' <summary>
	''' Reads an icon from the resources assembly.
	''' </summary>
	''' <param name="resourceName">Name of a resource to read</param>
	''' <returns>An icon object</returns>
	Private Function ReadIcon(resourceName As String) As Icon
		Try
			Dim myAssembly As System.Reflection.Assembly
			Dim imageStream As Stream
			myAssembly = System.Reflection.Assembly.Load("Service Portal Resources")
			imageStream = myAssembly.GetManifestResourceStream("Service_Portal_Resources." + resourceName)
			Return New Icon(imageStream)
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)
		End Try
		Return Nothing

	End Function

	''' <summary>
	''' Reads the App configuration file
	''' </summary>
	Public Sub ReadApps()
		Dim o As XmlNode

		Dim appGroupNodes As XmlNodeList
		Try
			ConfigDocument = New XmlDocument()
			ConfigDocument.Load(ConfigFilePath)
			VersionText = GetConfigString(ConfigDocument, "", "version")
			VersionNumber = Val(VersionText)
			VersionText = VersionText.Insert(3, "-")
			'Get the appGroups
			appGroupNodes = ConfigDocument.DocumentElement.GetElementsByTagName("appGroup")
			For Each o In appGroupNodes
				Dim group As AppGroup = ReadGroup(DirectCast(o, XmlElement))
				AppGroups.Add(group)
			Next
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)
		End Try
	End Sub

	' Remove the AppGroups from the document
	Private Sub ClearGroups()
		Dim appGroupNodes As XmlNodeList

		Try
			appGroupNodes = ConfigDocument.DocumentElement.GetElementsByTagName("appGroup")
			Dim i As Integer = appGroupNodes.Count - 1
			Do While i >= 0
				ConfigDocument.DocumentElement.RemoveChild(appGroupNodes(i))
				i -= 1
			Loop
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)
		End Try
	End Sub

	' Save the Appgroups into the document
	Private Sub ReWriteGroups()
		On Error Resume Next
		If Me.ConfigDocument Is Nothing Then Return
		ClearGroups()

		Dim i As Integer = 0
		Do While i <= Count - 1
			Dim _appGroup As XmlElement = ConfigDocument.CreateElement("appGroup")
			Dim _caption As XmlElement = ConfigDocument.CreateElement("caption")
			Dim _tooltip As XmlElement = ConfigDocument.CreateElement("tooltip")

			_caption.InnerText = Me(i).Caption
			_tooltip.InnerText = Me(i).Tooltip
			_appGroup.AppendChild(_caption)
			_appGroup.AppendChild(_tooltip)

			Dim k As Integer = 0
			Do While k <= Me(i).MIDs.Count - 1
				Dim _mID As XmlElement = ConfigDocument.CreateElement("mID")

				_mID.InnerText = CStr(Me(i).MIDs(k))
				_appGroup.AppendChild(_mID)
				k += 1
			Loop

			Dim j As Integer = 0
			Do While j <= Me(i).SAs.Count - 1
				Dim _sourceAddress As XmlElement = ConfigDocument.CreateElement("sourceAddress")

				_sourceAddress.InnerText = CStr(Me(i).SAs(j))
				_appGroup.AppendChild(_sourceAddress)
				j += 1
			Loop

			Dim n As Integer = 0
			Do While n <= Me(i).Count - 1
				Dim _appButton As XmlElement = ConfigDocument.CreateElement("appButton")
				Dim _application As XmlElement = ConfigDocument.CreateElement("application")
				Dim _hint As XmlElement = ConfigDocument.CreateElement("hint")
				Dim _path As XmlElement = ConfigDocument.CreateElement("path")
				Dim _excludeFromPath As XmlElement = ConfigDocument.CreateElement("pathExclude")
				Dim _arguments As XmlElement = ConfigDocument.CreateElement("arguments")
				Dim _searchedFor As XmlElement = ConfigDocument.CreateElement("searchedFor")
				Dim _currentVer As XmlElement = ConfigDocument.CreateElement("currentVer")
				Dim _latestVer As XmlElement = ConfigDocument.CreateElement("latestVer")

				_caption = ConfigDocument.CreateElement("caption")
				_tooltip = ConfigDocument.CreateElement("tooltip")

				If Me(i)(n).HintRequired Then
					Dim _att As XmlAttribute = ConfigDocument.CreateAttribute("required")
					_att.Value = CStr(True)
					_hint.Attributes.Append(_att)
				End If
				_application.InnerText = Me(i)(n).Application
				_hint.InnerText = Me(i)(n).Hint

				_path.InnerText = Me(i)(n).Path
				_excludeFromPath.InnerText = Me(i)(n).ExcludeFromPath
				_arguments.InnerText = Me(i)(n).Arguments
				_caption.InnerText = Me(i)(n).Caption
				_tooltip.InnerText = Me(i)(n).Tooltip
				_searchedFor.InnerText = Me(i)(n).SearchedFor.ToString()
				_currentVer.InnerText = Me(i)(n).CurrentVersion.ToString()
				_latestVer.InnerText = Me(i)(n).LatestVersion.ToString()
				_appButton.AppendChild(_application)
				_appButton.AppendChild(_hint)
				_appButton.AppendChild(_path)
				If Not (Me(i)(n).ExcludeFromPath = "") Then
					_appButton.AppendChild(_excludeFromPath)
				End If
				_appButton.AppendChild(_arguments)
				_appButton.AppendChild(_caption)
				_appButton.AppendChild(_tooltip)

				Dim m As Integer = 0
				Do While m <= Me(i)(n).Manufacturer.Count - 1
					Dim _manufacturer As XmlElement = ConfigDocument.CreateElement("manufacturer")

					_manufacturer.InnerText = CStr(Me(i)(n).Manufacturer(m))
					_appButton.AppendChild(_manufacturer)
					m += 1
				Loop
				_appButton.AppendChild(_searchedFor)
				_appButton.AppendChild(_currentVer)
				_appButton.AppendChild(_latestVer)

				_appGroup.AppendChild(_appButton)
				n += 1
			Loop

			ConfigDocument.DocumentElement.AppendChild(_appGroup)
			i += 1
		Loop
	End Sub

	''' <summary>
	''' Save the current searchStatus to the app configuration file
	''' </summary>
	Public Sub SaveSearchStatus()
		Try
			Status.SaveStatus(True)
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)

		End Try
	End Sub

	''' <summary>
	''' Clears the search status from the app configuration file
	''' </summary>
	Public Sub ClearSearchStatus()
		Try
			Status.ClearSearchStatus()
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)

		End Try
	End Sub

	''' <summary>
	''' Write the apps configuration file back to disk.
	''' </summary>
	Public Sub Save()
		Try
			If ConfigDocument IsNot Nothing Then
				ReWriteGroups()
				Dim mAttributes As FileAttributes = System.IO.File.GetAttributes(Me.ConfigFilePath)
				If (mAttributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
					Try
						mAttributes = mAttributes And Not FileAttributes.ReadOnly
						System.IO.File.SetAttributes(Me.ConfigFilePath, mAttributes)
					Catch ex As Exception
						Throw New Exception("The configuration file is read-only and could not be overwritten.")
					End Try
				End If
				ConfigDocument.Save(Me.ConfigFilePath)
			End If
			Status.SaveStatus(True)
		Catch ex As Exception
			Diagnostics.Trace.Write(ex)
			' The caller must know that the file was not written.
			Throw
		End Try
	End Sub

End Class
