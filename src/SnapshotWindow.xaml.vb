' Builds, for one graphic aspect at a time, an encrypted text report of the graphic's views and
' property values, plus a snapshot image of the graphic as it is shown. The caller hands an object
' and aspect to GetGraphic, which asks HasChanged whether the stored report still carries the
' aspect's modification time and, if it does, only sets isDone. Otherwise GetGraphic loads the
' element, sizes the canvas and window, writes the report, places a viewer on the canvas and
' starts a 100 ms one-shot timer. The tick renders the canvas through an in-memory XPS page into a
' bitmap, saves it as PNG in the snapshot folder and sets isDone, which callers read to move on.
' The zoom fields and viewer sizes set in GetGraphic are read later by the capture and render
' steps.
Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports ABB.xA.Core.AspectObjects
Imports ABB.xA.ProcessGraphics.GDLSupport
Imports ABB.xA.ProcessGraphics.Types
Imports AfwDynamicGraphics
Imports ABB.xA.Core
Imports ABB.xA.ProcessGraphics.Design
Imports ABB.xA.ProcessGraphics.SystemAccess
Imports ABB.xA.ProcessGraphics.Adapter.Implementation
Imports System.IO.Packaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.IO
Imports System.Timers
Imports System.Security.Cryptography
Partial Public Class SnapshotWindow
	Inherits System.Windows.Window
	Implements IViewPanelHost
	Implements IDisposable

	''' <summary>
	''' Set by CaptureVisual and read by the timer tick; it is Nothing when the capture failed.
	''' </summary>
	Private imageToSave As BitmapSource
	Private Const MinimumAssystWidth As Integer = 425
	''' <summary>
	''' Width a graphic must exceed before the text bar is drawn under it; it is also added to the
	''' capture width.
	''' </summary>
	Private Const MinimumGraphicWidth As Integer = 110
	Friend _contentCanvas As New Canvas()
	''' <summary>
	''' Viewer size in pixels at the chosen zoom; GetGraphic enlarges both by the bar size before
	''' the capture reads them.
	''' </summary>
	Dim graphicViewerWidth As Double
	Dim graphicViewerHeight As Double
	Dim BrowserTitle As String = String.Empty
	Dim GraphicViewer As GraphicsViewerControl
	Dim captureTimer As DispatcherTimer
	Dim graphicElement As ABB.xA.ProcessGraphics.Design.Element
	Dim graphicStorage As ElementStorage
	Dim adapter As SystemAccessAdapter
	Dim aspectItem As IAspect
	Dim myObject As ABBObject
	Dim myAspect As ABBAspect
	Dim SelectedAspectItem As AspectRef
	''' <summary>
	''' Key for both encrypting new reports and decrypting stored ones, so changing it makes every
	''' stored report fail to decrypt and count as changed.
	''' </summary>
	Private _Password As String
	''' <summary>
	''' Set True when the current graphic is finished, skipped as unchanged, or abandoned after an
	''' error.
	''' </summary>
	Public isDone As Boolean
	Dim elementReference As IElementInstanceReference
	Dim elementId As IGenericElementId
	Dim RepAssystInfo As String
	Dim RepAssystSnapshot As String
	Dim RepAssystSettings As String
	''' <summary>
	''' Target zoom; GetGraphic divides it by the screen zoom to get PageZoomFactor, which scales
	''' the saved bitmap.
	''' </summary>
	Dim _Precision As Integer
	''' <summary>
	''' Left and top offsets for the render layout; GetGraphic resets both to 0.
	''' </summary>
	Dim GraphicWidth As Double
	Dim GraphicHeight As Double
	Private Const BarHeight As Double = 44.0
	''' <summary>
	''' Both zoom factors are recomputed by GetGraphic before the render uses them, so the
	''' constructor values only hold until then.
	''' </summary>
	Dim ActualZoomFactor As Double
	Dim PageZoomFactor As Double
	Dim CodeAspect As String
	Dim _Email As String

	Public Sub New(ByVal password As String, ByVal RepAssystInfo As String, ByVal RepAssystSnapshot As String, _
				   ByVal RepAssystSettings As String, ByVal Precision As Integer, ByVal Email As String)
		MyBase.New()
		ActualZoomFactor = 96.0 'This is the factor to convert pixcels to page size
		PageZoomFactor = 94.0 'This is the factor to convert from size of page units (do a page setup and see the size difference)
		_Precision = Precision
		Me.RepAssystInfo = RepAssystInfo
		Me.RepAssystSnapshot = RepAssystSnapshot
		Me.RepAssystSettings = RepAssystSettings
		_Email = Email
		' This call is required by the designer.
		InitializeComponent()
		Me._Password = password
		' Add any initialization after the InitializeComponent() call.
		_contentCanvas.Margin = New Thickness(0)
		_contentCanvas.Background = Brushes.Transparent
		' The canvas becomes the window's content; GetGraphic places the viewer and bar on it, and
		' the capture renders it.
		Me.AddChild(_contentCanvas)
	End Sub


	''' <summary>
	''' Decides whether a graphic needs a new report and snapshot. It reads myAspect, so GetGraphic
	''' must set that field first. A missing report or snapshot, or a decrypted report of 400
	''' characters or fewer, counts as changed.
	''' </summary>
	Public Function HasChanged(ByVal fileName As String) As Boolean
		Dim ModifiedTimePrefix As String = "Modification Time = " & myAspect.ModificationTime
		Dim fullFileName As String = RepAssystInfo & "\" & fileName
		Dim fullFileNameSS As String = RepAssystSnapshot & "\" & fileName.Replace(".assyst", ".xps")
		If Not File.Exists(fullFileName) Then
			Return True
		End If
		If Not File.Exists(fullFileNameSS) Then
			Return True
		End If
		' A report that fails to decrypt comes back as the 17-character text "Changing Password",
		' which falls under the 400-character test and is treated as changed.
		Dim decryptedReport As String = Decrypt(fullFileName, Me._Password)
		If decryptedReport.Length > 400 Then
			' Reads the modification-time text from the start of the decrypted report, where
			' GetGraphic writes it as the first line. Any mismatch counts as a change.
			Dim contents As String = decryptedReport.Substring(0, ModifiedTimePrefix.Length) 'Where the date is stored in the file
			If contents <> ModifiedTimePrefix Then

				' Keeps the earlier report and snapshot in the folders' archive subfolder, where
				' StartStop moves the previous run's files, in place of an earlier copy there.
				Dim oldFileName As String = fullFileName.Replace(RepAssystInfo & "\", RepAssystInfo & Embedded.StringTable.ReadString(222))
				Dim oldFileNameSS As String = fullFileNameSS.Replace(RepAssystSnapshot & "\", RepAssystSnapshot & Embedded.StringTable.ReadString(222))
				' Earlier archive copies are deleted first so the moves below do not fail on an
				' existing target.
				If File.Exists(oldFileName) Then File.Delete(oldFileName)
				If File.Exists(oldFileNameSS) Then File.Delete(oldFileNameSS)
				File.Move(fullFileName, oldFileName)
				File.Move(fullFileNameSS, oldFileNameSS)

				Return True
			Else
				Return False
			End If
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Handles one aspect per call. It returns early, with isDone set, for an unchanged graphic or
	''' an adapter failure. Otherwise isDone is left for the timer tick or the error handler to set.
	''' Dispose clears the canvas, so this must not run after Dispose.
	''' </summary>
	Public Sub GetGraphic(ByVal myObject As ABBObject, ByVal myAspect As ABBAspect, ByVal objectManager As AspectObjects.IDisposableObjectManager, _
				  ByVal Code As String)
		Me.myObject = myObject
		Me.myAspect = myAspect
		Me.CodeAspect = Code
		' Example: object "Tank:1" with aspect "Main(View)" gives "Tank_1_Main_View__" followed by
		' both ids and ".assyst"; the timer tick builds the same name with ".xps" for the
		' snapshot.
		Dim fileName As String = myObject.Name & _
								 "_" & myAspect.Name & _
								 "_" & myObject.id.ToString & _
								 "_" & myAspect.id.ToString & ".assyst"

		fileName = fileName.Replace(":", "_")
		fileName = fileName.Replace("\", "_")
		fileName = fileName.Replace("/", "_")
		fileName = fileName.Replace("(", "_")
		fileName = fileName.Replace(")", "_")
		fileName = fileName.Replace("{", "_")
		fileName = fileName.Replace("}", "_")
		fileName = fileName.Replace("[", "_")
		fileName = fileName.Replace("]", "_")


		If Me.HasChanged(fileName) = False Then
			Me.isDone = True
			Exit Sub
		End If

		SelectedAspectItem = Nothing
		SelectedAspectItem = New AspectRef(myAspect.Object.id, myAspect.id)
		aspectItem = Nothing

		'This is so that any one click operation will just reload the current content
		_contentCanvas.Children.Clear()
		aspectItem = objectManager.AspectObjectsOperations.GetAspect(SelectedAspectItem.ObjectId, SelectedAspectItem.AspectId)



		' The viewer and adapter from the previous call are released before new ones are made, so
		' one window can be reused for many aspects.
		If Not GraphicViewer Is Nothing Then
			DirectCast(GraphicViewer, IDisposable).Dispose()
			GraphicViewer.Dispose()
			GraphicViewer = Nothing
		End If

		If Not adapter Is Nothing Then
			DirectCast(adapter, IDisposable).Dispose()
			adapter.Dispose()
			adapter = Nothing
		End If
		Try
			adapter = New SystemAccessAdapter(objectManager.Context, aspectItem.Id, OperationalMode.Operation, Nothing)
		Catch ex As Exception
			'Something wrong with the adapter
			MessageBox.Show("Adapter Exception")
			Me.isDone = True
			Exit Sub
		End Try

		Try
			If Not graphicStorage Is Nothing Then
				graphicStorage.Dispose()
				graphicStorage = Nothing
			End If

			If Not graphicElement Is Nothing Then
				graphicElement = Nothing
			End If

			graphicStorage = New ElementStorage(objectManager)
			graphicElement = graphicStorage.GetElement(aspectItem)


			Dim screenWidth As Integer = My.Computer.Screen.Bounds.Width
			Dim screenHeight As Integer = My.Computer.Screen.Bounds.Height
			' Starts at 94 pixels per unit, raises the zoom so the graphic is at least 300 wide,
			' then lowers it to fit the screen width and the screen height less 150; the screen
			' limits win. Example on a 1920 x 1080 screen with a 30 x 15 graphic: 2820 is over
			' 1920, so the zoom is 64; 960 is over 930, so it becomes 62; the canvas is then 1864
			' x 942.
			ActualZoomFactor = 94.0
			If graphicElement.Width * ActualZoomFactor < 300 Then
				ActualZoomFactor = 300 / graphicElement.Width
			End If
			If graphicElement.Width * ActualZoomFactor > screenWidth Then
				ActualZoomFactor = screenWidth / graphicElement.Width
			End If
			If graphicElement.Height * ActualZoomFactor > (screenHeight - 150) Then
				ActualZoomFactor = (screenHeight - 150) / graphicElement.Height
			End If
			' The extra 4 and 12 leave room around the viewer, which is placed at offset 2, 2.
			_contentCanvas.Width = graphicElement.Width * ActualZoomFactor + 4

			_contentCanvas.Height = graphicElement.Height * ActualZoomFactor + 12
			graphicViewerWidth = graphicElement.Width * ActualZoomFactor
			graphicViewerHeight = graphicElement.Height * ActualZoomFactor
			Me.Height = graphicElement.Height * ActualZoomFactor
			Me.Width = graphicElement.Width * ActualZoomFactor

			' After these two lines ActualZoomFactor equals _Precision. Example: precision 124
			' with zoom 62 gives a PageZoomFactor of 2, and 124 is written as the report's zoom
			' factor.
			PageZoomFactor = _Precision / ActualZoomFactor

			ActualZoomFactor *= PageZoomFactor
			GraphicWidth = 0
			GraphicHeight = 0
			Dim i As Integer = 0
			' HasChanged compares the start of the decrypted report, so the modification time
			' must stay the first header line.
			Dim accumulatePresentation As String = "Modification Time = " & myAspect.ModificationTime.ToString & System.Environment.NewLine
			accumulatePresentation &= "Object Name = " & myObject.Name & System.Environment.NewLine
			accumulatePresentation &= "Aspect Name = " & myAspect.Name & System.Environment.NewLine
			accumulatePresentation &= "Object ID = " & myObject.id.ToString & System.Environment.NewLine
			accumulatePresentation &= "Aspect ID = " & myAspect.id.ToString & System.Environment.NewLine
			accumulatePresentation &= "Aspect Category = " & myAspect.AspectCategory.Name & System.Environment.NewLine
			accumulatePresentation &= "Name of Assyst = " & graphicElement.GetCustomViewSelection.GetPresentation(True, True, True, True) & System.Environment.NewLine
			accumulatePresentation &= "Zoom Range = " & graphicElement.PresentationMode.ToString & System.Environment.NewLine
			accumulatePresentation &= "Last Modified Date = " & graphicElement.ObjectAware.ToString & System.Environment.NewLine
			accumulatePresentation &= "Graphic Width = " & graphicElement.Width.ToString & System.Environment.NewLine
			accumulatePresentation &= "Graphic Height = " & graphicElement.Height.ToString & System.Environment.NewLine
			accumulatePresentation &= "Graphic Zoom Factor = " & ActualZoomFactor.ToString & System.Environment.NewLine
			accumulatePresentation &= "Report Data" & System.Environment.NewLine
			accumulatePresentation &= "Data Format = " & (1.0).ToString & System.Environment.NewLine
			accumulatePresentation &= "End Of Data " & System.Environment.NewLine
			accumulatePresentation &= System.Environment.NewLine 'Blank line for use with future updates

			i = 0

			If graphicElement.ExpressionVariables.Count > 0 Then
				accumulatePresentation &= System.Environment.NewLine
				While i < graphicElement.ExpressionVariables.Count
					accumulatePresentation &= "Expression Variable Name=" & graphicElement.ExpressionVariables(i).Name & _
											  "|value=" & graphicElement.ExpressionVariables(i).Expression.GetPresentation(True, True, True, True) & _
											  System.Environment.NewLine
					i += 1
				End While
			End If
			Dim j As Integer = 0

			' Each view is selected in turn to list its items, and the view is set back to 0
			' afterwards. A graphic item that is not a DynamicPropertiesItem throws from the cast
			' outside the inner Try, which ends in the outer Catch: the error is shown and no
			' report is written.
			For j = 0 To graphicElement.NumberOfViews - 1
				graphicElement.CurrentView = j
				accumulatePresentation &= System.Environment.NewLine
				accumulatePresentation &= "View Number - " & graphicElement.CurrentView.ToString & System.Environment.NewLine
				i = 0
				While i < graphicElement.GraphicItems.Count
					Dim y As Integer = 0
					' The item's header line is written once, before its first property, so an
					' item with no properties adds nothing to the report.
					Dim beenThere As Boolean = False
					While y < DirectCast(graphicElement.GraphicItems(i), DynamicPropertiesItem).Properties.Count
						Dim PropertyName As String = DirectCast(graphicElement.GraphicItems(i), DynamicPropertiesItem).Properties(y).Name
						If Not beenThere Then
							accumulatePresentation &= "   " & System.Environment.NewLine
							beenThere = True
							accumulatePresentation &= DirectCast(graphicElement.GraphicItems(i), DynamicPropertiesItem).Name & _
													  "|Aspect - " & DirectCast(graphicElement.GraphicItems(i), DynamicPropertiesItem).TypeName & _
													  System.Environment.NewLine
						End If
						' A property whose value cannot be presented is left out and the listing
						' goes on with the next property.
						Try
							accumulatePresentation &= DirectCast(graphicElement.GraphicItems(i), DynamicPropertiesItem).Name & _
													  "|Property Name=" & PropertyName & _
													  "|value=" & DirectCast(graphicElement.GraphicItems(i), DynamicPropertiesItem).Properties(y).Value.GetPresentation(True, True, True, True) & _
													  System.Environment.NewLine
						Catch ex As Exception
							'Not accepting anything
						End Try
						y += 1
					End While
					i += 1
				End While
			Next
			' Puts the element back on its first view after each view has been selected for
			' listing.
			graphicElement.CurrentView = 0
			accumulatePresentation &= "   " & System.Environment.NewLine
			accumulatePresentation &= "End Of Variable Values **************************" & System.Environment.NewLine
			accumulatePresentation &= "Start Of Settings" & System.Environment.NewLine
			accumulatePresentation &= "Settings Reserved" & System.Environment.NewLine
			accumulatePresentation &= "End Of Report" & System.Environment.NewLine

			If adapter Is Nothing Then
				Me.isDone = True
			Else
				Dim disp As New Special
				' Aspects in that category, and the Faceplate, Configuration and Diagnostic codes,
				' pass elementId to the viewer call; every other aspect passes elementReference.
				If (myAspect.AspectCategory.Name = "b052cd9f-7df4-49fe-b41d-6f9bc05d4392") Or (Code = "Faceplate") Or (Code = "Configuration") Or (Code = "Diagnostic") Then
					disp.GetGraphicsViewerControl(adapter, GraphicViewer, elementId, New DisplayMessage(AddressOf GenericMessages))
				Else
					disp.GetGraphicsViewerControl(adapter, GraphicViewer, elementReference, New DisplayMessage(AddressOf GenericMessages))
				End If
				disp = Nothing
			End If
			If Not (GraphicViewer Is Nothing) Then


				' Only with an empty title is the viewer hosted and the capture scheduled;
				' otherwise the graphic is marked done with no snapshot.
				If BrowserTitle = String.Empty Then
					GraphicViewer.ActionTopOfTabs()
					GraphicViewer.SetHost(Me)
					GraphicViewer.Margin = New Thickness(0)
					GraphicViewer.Resize(New Size(Me.Width, Me.Height))
					GraphicViewer.MaxWidth = graphicViewerWidth
					GraphicViewer.MaxHeight = graphicViewerHeight
					GraphicViewer.Background = Brushes.LightGray
					_contentCanvas.Children.Clear()
					_contentCanvas.Children.Add(GraphicViewer)
					Canvas.SetLeft(GraphicViewer, 2)
					Canvas.SetTop(GraphicViewer, 2)


					' The bar sits just below the graphic at its full height; graphics of 110
					' pixels or less in width get no bar.
					If graphicViewerWidth > MinimumGraphicWidth Then
						Dim thisMessage As New Label
						thisMessage.Background = Brushes.Transparent
						thisMessage.Padding = New Thickness(4)
						thisMessage.FontSize = 24
						thisMessage.Height = BarHeight
						thisMessage.Foreground = Brushes.Blue
						thisMessage.Content = "Properly display with " & _Email
						Canvas.SetLeft(thisMessage, 13)
						Canvas.SetTop(thisMessage, graphicViewerHeight)
						_contentCanvas.Children.Add(thisMessage)
					End If


					' The capture size is grown by the bar height and 110 in width, so the render
					' covers the bar as well as the graphic.
					graphicViewerHeight += BarHeight
					graphicViewerWidth += MinimumGraphicWidth

					' The timer ticks on the dispatcher of the calling thread, so the capture runs
					' after this method returns and the viewer has had at least 100 ms to load.
					Call StartCaptureTimer()

				Else
					Me.isDone = True
				End If
			End If

			' The report is written even while the capture is still pending; an exception before
			' this point leaves no report.
			Dim reportPath As String = Me.RepAssystInfo & fileName

			' Writes the report afresh. When HasChanged returned True only because the snapshot was
			' missing or the report did not decrypt, the earlier report was not moved and is replaced.
			Dim objWriter As New System.IO.StreamWriter(reportPath, False)
			' The report is encrypted with the window's password and written as one line, which
			' Decrypt later reads back whole.
			Dim cryptoHelp As New Embedded.TripleDesCipher(Me._Password)
			accumulatePresentation = cryptoHelp.Encrypt(accumulatePresentation)
			cryptoHelp = Nothing
			objWriter.WriteLine(accumulatePresentation)

			objWriter.Close()

			objWriter.Dispose()
			objWriter = Nothing

		Catch ex As Exception
			MessageBox.Show(ex.Message)
			Me.isDone = True
		End Try

	End Sub

	''' <summary>
	''' Reads the whole file and decrypts it with the given password. A CryptographicException is
	''' turned into a short sentinel text, while other errors, such as an unreadable file, reach the
	''' caller.
	''' </summary>
	Public Function Decrypt(ByVal fileName As String, ByVal password As String) As String
		Dim objReader As New System.IO.StreamReader(fileName)
		Dim contents As String
		contents = objReader.ReadToEnd()
		objReader.Close()
		objReader.Dispose()
		objReader = Nothing

		Dim decryptedContents As String
		Dim cryptoHelp As New Embedded.TripleDesCipher(password)

		Try
			decryptedContents = cryptoHelp.Decrypt(contents)
		Catch ex As CryptographicException
			decryptedContents = "Changing Password"
		End Try


		Return decryptedContents

	End Function
	'Screen page output
	Private Sub CaptureVisual(ByVal container As Panel)
		' The fixed URI lets only one in-memory XPS package be registered at a time. The Finally
		' block removes it, so the next capture can add it again without a clash.
		Dim fileName As String = "xpsDocument://test.xps"

		Dim uri As New Uri(fileName)

		Try

			Using xpsStream As New MemoryStream()

				Dim xpsPackage As Package = Package.Open(xpsStream, FileMode.Create, FileAccess.ReadWrite)
				PackageStore.AddPackage(uri, xpsPackage)
				Using xpsDoc As New XpsDocument(xpsPackage, CompressionOption.Maximum, fileName)

					Dim GUIControlObject As AfwDynamicGraphics.Context
					' The cast requires the canvas's first child to be the viewer, which
					' GetGraphic adds first; if it is not, the catch leaves imageToSave as
					' Nothing.
					GUIControlObject = CType(container.Children(0), AfwDynamicGraphics.GraphicsViewerControl).Context
					Dim gui As Visual
					gui = GetXpsPageVisual(xpsDoc, container)

					' Renders the XPS page at the enlarged viewer size, so the text bar is part of
					' the image.
					imageToSave = GetRenderTargetBitmapFromVisual(gui, graphicViewerWidth, graphicViewerHeight)

				End Using
				xpsStream.Dispose()
				xpsStream.Close()

			End Using
		Catch exp As Exception
			imageToSave = Nothing
		Finally
			' Runs on success and on failure alike, so a failed capture does not leave the URI
			' registered.
			If PackageStore.GetPackage(uri) IsNot Nothing Then
				PackageStore.RemovePackage(uri)
			End If

		End Try


	End Sub

	''' <summary>
	''' Returns Nothing for a null visual or a size that is not positive. Otherwise it lays the
	''' visual out at the raw size inside a uniform Viewbox and renders it at a higher pixel
	''' density. Errors are rethrown with their full text as the message.
	''' </summary>
	Private Function GetRenderTargetBitmapFromVisual(ByVal target As Visual, ByVal actualWidthRaw As Double, ByVal actualHeightRaw As Double) As BitmapSource
		Try
			If target Is Nothing Then
				Return Nothing
			End If
			Dim bmp As RenderTargetBitmap = Nothing
			If actualWidthRaw > 0 Then
				If actualHeightRaw > 0 Then
					' The pixel size and the DPI are both scaled by PageZoomFactor, so the image
					' keeps its layout size with more pixels. Example: 1970 x 974 at a factor of 2
					' gives 3940 x 1948 pixels at 192 DPI.
					bmp = New RenderTargetBitmap(Convert.ToInt32((actualWidthRaw) * PageZoomFactor), _
												 Convert.ToInt32((actualHeightRaw) * PageZoomFactor), _
												 96 * PageZoomFactor, 96 * PageZoomFactor, _
												 PixelFormats.Pbgra32)

					Dim pres As New ContentPresenter()
					pres.Content = target
					pres.Margin = New Thickness(0)
					Dim viewBox As New Viewbox()
					viewBox.Child = pres
					viewBox.Stretch = Stretch.Uniform

					viewBox.Measure(New Size((actualWidthRaw), (actualHeightRaw)))
					' GraphicWidth and GraphicHeight are used as the layout offset; GetGraphic
					' sets both to 0.
					viewBox.Arrange(New Rect(GraphicWidth, GraphicHeight, actualWidthRaw, actualHeightRaw))
					viewBox.UpdateLayout()

					bmp.Render(viewBox)
				End If
			End If
			Return bmp
		Catch ex As Exception
			Throw (New Exception(ex.ToString))
		End Try

	End Function
	''' <summary>
	''' Gives the viewer this window as its host window.
	''' </summary>
	Public Function DewHost() As System.Windows.Window Implements AfwDynamicGraphics.IViewPanelHost.DewHost

		Return Windows.Window.GetWindow(Me)

	End Function

	''' <summary>
	''' Zoom changes from the viewer are ignored; the zoom is fixed by GetGraphic.
	''' </summary>
	Public Sub OnZoomFactorChanged(ByVal zoomFactor As Single) Implements AfwDynamicGraphics.IViewPanelHost.OnZoomFactorChanged

	End Sub


	''' <summary>
	''' Releases the element storage, canvas, viewer and adapter, then closes the window; GetGraphic
	''' cannot be used afterwards because the canvas is gone.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose

		If Not Me.graphicStorage Is Nothing Then
			Me.graphicStorage.Dispose()
			Me.graphicStorage = Nothing
		End If

		If Not Me.graphicElement Is Nothing Then
			Me.graphicElement = Nothing
		End If

		If Not Me._contentCanvas Is Nothing Then
			Me._contentCanvas.Children.Clear()
			Me._contentCanvas = Nothing
		End If

		If Not Me.GraphicViewer Is Nothing Then
			DirectCast(Me.GraphicViewer, IDisposable).Dispose()
			Me.GraphicViewer.Dispose()
			Me.GraphicViewer = Nothing
		End If

		If Not Me.adapter Is Nothing Then
			DirectCast(Me.adapter, IDisposable).Dispose()
			Me.adapter.Dispose()
			Me.adapter = Nothing
		End If

		Me.Close()

	End Sub


	''' <summary>
	''' The timer is stopped and unhooked first, so the capture runs once for each StartCaptureTimer
	''' call.
	''' </summary>
	Private Sub imageCaptureTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
		Me.captureTimer.Stop()
		Me.captureTimer.IsEnabled = False
		RemoveHandler Me.captureTimer.Tick, AddressOf imageCaptureTimer_Tick
		'This saves the file after the graphic has loaded

		Call CaptureVisual(_contentCanvas)
		Dim pngEncoder As BitmapEncoder = New PngBitmapEncoder()
		Dim imageStream As FileStream = Nothing
		Try
			' Uses the same name cleaning as GetGraphic so that HasChanged finds this snapshot.
			' The image is PNG-encoded even though the name ends in .xps.
			Dim fileName As String = myObject.Name & _
				 "_" & myAspect.Name & _
				 "_" & myObject.id.ToString & _
				 "_" & myAspect.id.ToString & ".xps"
			fileName = fileName.Replace(":", "_")
			fileName = fileName.Replace("\", "_")
			fileName = fileName.Replace("/", "_")
			fileName = fileName.Replace("(", "_")
			fileName = fileName.Replace(")", "_")
			fileName = fileName.Replace("{", "_")
			fileName = fileName.Replace("}", "_")
			fileName = fileName.Replace("[", "_")
			fileName = fileName.Replace("]", "_")


			fileName = RepAssystSnapshot & fileName 'where all the screen shots are held

			imageStream = New FileStream(fileName, FileMode.Create)
			' A capture that failed leaves imageToSave as Nothing, which makes this line throw
			' after the file has been created.
			pngEncoder.Frames.Add(BitmapFrame.Create(imageToSave))
			pngEncoder.Save(imageStream)
			imageStream.Close()

			imageStream.Dispose()
			imageStream = Nothing


		Catch ex As Exception
			' A failed capture or save closes and removes the file it opened, so that no empty or
			' broken snapshot is left and HasChanged renews this graphic on the next pass.
			If Not imageStream Is Nothing Then
				imageStream.Close()
				File.Delete(imageStream.Name)
			End If
		End Try

		' Set even when the capture or save failed, so the run moves on to the next graphic.
		Me.isDone = True

	End Sub

	''' <summary>
	''' Any earlier timer is stopped and dropped before a new one is made, so at most one capture is
	''' pending from this method.
	''' </summary>
	Private Sub StartCaptureTimer()
		If Not Me.captureTimer Is Nothing Then
			Me.captureTimer.IsEnabled = False
			Me.captureTimer.Stop()
			Me.captureTimer = Nothing
		End If
		Me.captureTimer = New DispatcherTimer()
		AddHandler Me.captureTimer.Tick, AddressOf imageCaptureTimer_Tick
		Me.captureTimer.Interval = New System.TimeSpan(0, 0, 0, 0, 100)
		Me.captureTimer.Start()
	End Sub


	''' <summary>
	''' Messages from the viewer are accepted and dropped.
	''' </summary>
	Private Sub GenericMessages(ByVal dmType As DisplayMessageType, ByVal url As String, ByVal message As String, ByVal isUrl As Boolean, ByVal isHtml As Boolean)
	End Sub
	Private Function GetXpsPageVisual(ByVal xpsDoc As XpsDocument, ByVal CurrScreenPage As UIElement) As Visual
		Try
			Dim writer As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(xpsDoc)
			writer.Write(CurrScreenPage)
			Dim gui As Visual = xpsDoc.GetFixedDocumentSequence().DocumentPaginator.GetPage(0).Visual

			Return gui

		Catch ex As Exception
			Throw (New Exception(ex.ToString))
		End Try
	End Function
	''' <summary>
	''' The viewer is always told that its host is active, visible and not minimized, so it draws as
	''' if on screen during the capture.
	''' </summary>
	Public Function IsActiveForm() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsActiveForm
		Return True
	End Function

	Public Function IsIconic() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsIconic
		Return False
	End Function

	Public Function IsVisible() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsVisible
		Return True
	End Function

End Class
