' Captures a picture and an encrypted text description of one process graphics aspect inside a WPF
' window that also serves as the graphics viewer's panel host. A caller hands an object and aspect
' to GetGraphic, which asks HasChanged whether work is needed and loads the element. It then sizes
' a zoom, writes a report of variables and view properties under RootPath, places a viewer on the
' shared canvas and arms a five-second DispatcherTimer. The timer's tick renders the canvas
' through an in-memory XPS document into a bitmap, saves it PNG-encoded under RootPathSnapshot and
' sets isDone. Dispose releases storage, viewer and adapter and closes the window.
Imports System.ComponentModel
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.IO.Packaging

Imports ABB.xA.Core.AspectObjects
Imports ABB.xA.ProcessGraphics.Types

Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports ABB.xA.ProcessGraphics.Adapter.Implementation


Namespace Snapshot
    ''' <summary>
    ''' Interaction logic for SnapshotWindow.xaml
    ''' </summary>
    Partial Public Class SnapshotWindow
        Inherits Window
        Implements AfwDynamicGraphics.IViewPanelHost, IDisposable
#Region "Private fields"
        ''' <summary>
        ''' Bitmap produced by GetCanvasGraphicSource and read by the timer tick; it is Nothing when
        ''' the capture failed.
        ''' </summary>
        Private imageToSave As BitmapSource
        Private Const MinimumAssystWidth As Integer = 425
        Private Const MinimumGraphicWidth As Integer = 110
        ''' <summary>
        ''' Canvas made the window content in the constructor; GetGraphic fills it with the viewer
        ''' and version label, and the tick renders it.
        ''' </summary>
        Friend _contentCanvas As Canvas = New Canvas()
        ''' <summary>
        ''' Scaled element height; once the viewer is placed it grows by BarHeight, so the rendered
        ''' image includes the label strip.
        ''' </summary>
        Private gaugeHeight As Double
        ''' <summary>
        ''' Scaled element width; once the viewer is placed it grows by 54 before rendering.
        ''' </summary>
        Private assystWidth As Double
        Private customViewLabel As String = String.Empty
        Private GaugeViewer As AfwDynamicGraphics.GraphicsViewerControl
        ''' <summary>
        ''' Capture timer; CreateNewTimerStoppingOldOneIfNeeded replaces it, and the tick detaches
        ''' its own handler.
        ''' </summary>
        Private timer As DispatcherTimer
        Private myElement As ABB.xA.ProcessGraphics.Design.Element
        Private myElementStorage As ABB.xA.ProcessGraphics.GDLSupport.ElementStorage
        Private mySystemAccess As ABB.xA.ProcessGraphics.Adapter.Implementation.SystemAccessAdapter
        Private currentAspect As ABB.xA.Core.AspectObjects.IAspect
        Private myABBObject As ABBObject
        Private myABBAspect As ABBAspect
        Private myAspectRef As ABB.xA.Core.AspectRef
        ''' <summary>
        ''' Key given to TripleDesCipher both when GetGraphic writes a report and when HasChanged
        ''' decrypts one, so both sides depend on the same value.
        ''' </summary>
        Private LabelPassword As String
        ''' <summary>
        ''' Set False on GetGraphic's early-exit and failure paths and True at the end of every
        ''' timer tick, whether or not the image was saved; a successful GetGraphic does not clear
        ''' it, so it keeps its previous value until then.
        ''' </summary>
        Public isDone As Boolean
        Private elementInstanceReference As IElementInstanceReference
        Private genericElementId As IGenericElementId
        Private emailAddress As String
        ''' <summary>
        ''' The three root paths are joined to file names by plain string concatenation, so each
        ''' must already end with a directory separator.
        ''' </summary>
        Private RootPath As String
        Private RootPathSnapshot As String
        Private RootPathSettings As String
        ''' <summary>
        ''' Element-to-screen scale chosen in GetGraphic; it is reset to 1 on each call.
        ''' </summary>
        Private ZoomRatio As Double = 1
        ''' <summary>
        ''' MyPrecision divided by the screen zoom; it multiplies both the pixel size and the DPI of
        ''' the rendered bitmap.
        ''' </summary>
        Private PrecisionRatio As Double = 1
        Private Const BarHeight As Double = 44
        Private MyPrecision As Integer
        Private CodeErrors As String
#End Region
#Region "Contructor & destructor"
        ''' <summary>
        ''' Stores the paths, precision, e-mail text and password for later calls, then attaches the
        ''' capture canvas with a 100-unit margin and a transparent background.
        ''' </summary>
        Public Sub New(ByVal password As String, ByVal RepAssystInfo As String, ByVal RepAssystSnapshot As String, ByVal RepAssystSettings As String, ByVal Precision As Integer, ByVal Email As String)
            MyPrecision = Precision
            RootPath = RepAssystInfo
            RootPathSnapshot = RepAssystSnapshot
            RootPathSettings = RepAssystSettings
            emailAddress = Email
            ' This call is required by the designer.
            InitializeComponent()
            LabelPassword = password
            _contentCanvas.Margin = New Thickness(100)
            _contentCanvas.Background = Brushes.Transparent
            MyBase.AddChild(_contentCanvas)
        End Sub
#End Region
#Region "Public methods"
        ''' <summary>
        ''' Looks for an earlier report and snapshot stored under the "AssystInfo" prefix. Returns
        ''' True when either file is missing, or when the decrypted report starts with the aspect's
        ''' current modification time; in that case both files are first moved to their unprefixed
        ''' names. Returns False otherwise, including when decryption yields "EncryptionError" or
        ''' text of five characters or fewer.
        ''' </summary>
        Public Function HasChanged(ByVal fileName As String) As Boolean
            'Check if the object has been changed or not. 
            'An object is checked if the aspect modification time is newer than what is written in the file  and if for one or two children, the modification time was newer than this one.


            Dim modificationTimeString As String = "ModificationTime:" & myABBAspect.ModificationTime

            Dim fileCheck As String = RootPath & "AssystInfo" & fileName

            ' The snapshot name is derived by swapping the extension, matching the .xps name the
            ' timer tick saves under.
            Dim imageFileCheck As String = RootPathSnapshot & "AssystInfo" & fileName.Replace(".xml", ".xps")

            If Not (File.Exists(fileCheck)) Then
                Return True
            End If

            If Not (File.Exists(imageFileCheck)) Then
                Return True
            End If

            Dim txt As String = Decrypt(fileCheck, LabelPassword)

            If (txt.Length > 5) Then

                If (txt.StartsWith(modificationTimeString)) Then

                    ' File.Move throws if the target already exists; HasChanged is called outside
                    ' GetGraphic's Try blocks, so that exception reaches GetGraphic's caller.
                    File.Move(fileCheck, fileCheck.Replace(RootPath + "AssystInfo", RootPath))
                    File.Move(imageFileCheck, imageFileCheck.Replace(RootPathSnapshot + "AssystInfo", RootPathSnapshot))
                    Return True
                End If

            End If

            Return False

        End Function

        ''' <summary>
        ''' Prepares the data in the Gauge and take a snapshot of it
        ''' </summary>
        ''' <param name="myObject">The object</param>
        ''' <param name="myAspect">The Aspect</param>
        ''' <param name="objectManager">The object manager</param>
        Public Sub GetGraphic(ByVal myObject As ABBObject, ByVal myAspect As ABBAspect, ByVal objectManager As IDisposableObjectManager, ByVal Code As String)

            myABBObject = myObject
            myABBAspect = myAspect

            CodeErrors = Code
            'Define name of file based on the object name, aspect name and their ids

            Dim fileName = myObject.Name() + "_" + myAspect.Name + "_" + myObject.id.ToString + "_" + myAspect.id.ToString + ".xml"

            fileName = fileName.Replace("|", "_")
            fileName = fileName.Replace("\", "_")
            fileName = fileName.Replace("/", "_")
            fileName = fileName.Replace("?", "_")
            fileName = fileName.Replace("*", "_")
            fileName = fileName.Replace(":", "_")
            fileName = fileName.Replace("<", "_")
            fileName = fileName.Replace(">", "_")
            fileName = fileName.Replace("""", "_")

            ' With no change reported, nothing is loaded, rendered or written.
            If Not (HasChanged(fileName)) Then
                isDone = False
                Return
            End If

            myAspectRef = New ABB.xA.Core.AspectRef(myAspect.[Object].id, myAspect.id)

            'Get object and aspect

            _contentCanvas.Children.Clear()
            currentAspect = objectManager.AspectObjectsOperations.GetAspect(myAspectRef.ObjectId, myAspectRef.AspectId)

            'First dispose SystemAccessAdapter - Mandatory step
            If (GaugeViewer IsNot Nothing) Then

                ' The previous viewer and adapter are released and cleared before a new adapter is
                ' built, so neither a later call nor Dispose sees the old instances.
                Dim disposable As IDisposable = GaugeViewer
                If disposable IsNot Nothing Then
                    disposable.Dispose()
                End If
                GaugeViewer.Dispose()
                GaugeViewer = Nothing
            End If
            If (mySystemAccess IsNot Nothing) Then

                Dim disposable As IDisposable = mySystemAccess
                If disposable IsNot Nothing Then
                    disposable.Dispose()
                End If
                mySystemAccess.Dispose()
                mySystemAccess = Nothing
            End If

            Try
                ' The adapter is opened in Design mode on the aspect; if construction fails, a
                ' bare message box is shown and the method returns with isDone left unchanged.
                mySystemAccess = New SystemAccessAdapter(objectManager.Context, currentAspect.Id, OperationalMode.Design, Nothing)

            Catch ex As Exception
                MessageBox.Show("Error: ")
                Return
            End Try

            Try
                ' Remove element if existing

                If (myElementStorage IsNot Nothing) Then
                    myElementStorage.Dispose()
                    myElementStorage = Nothing
                End If
                If (myElement IsNot Nothing) Then
                    myElement = Nothing
                End If

                myElementStorage = New ABB.xA.ProcessGraphics.GDLSupport.ElementStorage(objectManager)
                ' TryCast yields Nothing for an element of another type; its first use below then
                ' throws, and the outer Catch sets isDone False, so no report is written.
                myElement = TryCast(myElementStorage.GetElement(currentAspect), ABB.xA.ProcessGraphics.Design.Element)
                Dim ScreenWidth = My.Computer.Screen.Bounds.Width
                Dim ScreenHeight As Integer = My.Computer.Screen.Bounds.Height


                ' Example: a 100x50 element on a 1920x1080 screen has width below 200, so
                ' ZoomRatio becomes 2. Then 200 fits the screen width and 100 fits 1080 - 300, so
                ' the canvas becomes 308x216 and assystWidth by gaugeHeight is 200x100. The checks
                ' run in order, so the screen limits override the 200-unit minimum.
                ZoomRatio = 1

                If (myElement.Width * ZoomRatio < 200) Then

                    ZoomRatio = 200 / myElement.Width

                End If

                If (myElement.Width * ZoomRatio > ScreenWidth) Then
                    ZoomRatio = ScreenWidth / myElement.Width

                End If

                If (myElement.Height * ZoomRatio > (ScreenHeight - 300)) Then
                    ZoomRatio = (ScreenHeight - 300) / myElement.Height
                End If

                ' The canvas is 2 * 54 units wider and 2 * 58 units taller than the scaled
                ' element.
                _contentCanvas.Width = myElement.Width * ZoomRatio + 2 * 54
                _contentCanvas.Height = myElement.Height * ZoomRatio + 2 * 58

                assystWidth = myElement.Width * ZoomRatio
                gaugeHeight = myElement.Height * ZoomRatio
                Me.Height = myElement.Height * ZoomRatio
                Me.Width = myElement.Width * ZoomRatio


                ' After these two lines ZoomRatio equals MyPrecision (precision 4: 4 / 2 = 2, then
                ' 2 * 2 = 4), and that value is what the report records as the zoom factor.
                PrecisionRatio = MyPrecision / ZoomRatio

                ZoomRatio *= PrecisionRatio

                Dim ii As Integer

                ' The first report line is the modification-time prefix that HasChanged compares
                ' on the next run.
                Dim objectInfo As String = "ModificationTime:" + myAspect.ModificationTime.ToString() + System.Environment.NewLine
                objectInfo += "Object name: " + myObject.Name() + System.Environment.NewLine
                objectInfo += "Aspect name: " + myAspect.Name + System.Environment.NewLine
                objectInfo += "Object id: " + myObject.id.ToString + System.Environment.NewLine
                objectInfo += "Aspect id: " + myAspect.id.ToString + System.Environment.NewLine
                objectInfo += "Aspect category: " + myAspect.AspectCategory().Name + System.Environment.NewLine
                objectInfo += "Aspect view: " + myElement.GetCustomViewSelection().GetPresentation(True, True, True, False) + System.Environment.NewLine
                objectInfo += "Presentation mode: " + myElement.PresentationMode.ToString() + System.Environment.NewLine
                objectInfo += "Object aware: " + myElement.ObjectAware.ToString() + System.Environment.NewLine
                objectInfo += "Width: " + myElement.Width.ToString() + System.Environment.NewLine
                objectInfo += "Height: " + myElement.Height.ToString() + System.Environment.NewLine
                objectInfo += "Zoom factor: " + ZoomRatio.ToString() + System.Environment.NewLine
                objectInfo += System.Environment.NewLine
                objectInfo += "Number of visualisation layers: " + (1.0).ToString() + System.Environment.NewLine
                objectInfo += System.Environment.NewLine
                objectInfo += System.Environment.NewLine
                'Add information about Variables of the assyst 
                ii = 1
                If (myElement.ExpressionVariables.Count > 1) Then
                    objectInfo += System.Environment.NewLine
                    While (ii < myElement.ExpressionVariables.Count)
                        objectInfo += ("<VariableAspect = " & myElement.ExpressionVariables(ii).Name.ToString() & " =" & myElement.ExpressionVariables(ii).Expression.GetPresentation(True, True, True, True) & System.Environment.NewLine)
                        ii += 1
                    End While
                End If


                Dim jj As Integer
                ' GraphicItems is read after each CurrentView change, so every view's items are
                ' listed; the view is set back to 0 afterwards.
                For i As Integer = 0 To myElement.NumberOfViews - 1

                    'Add information about properties of the Views

                    myElement.CurrentView = i
                    objectInfo += System.Environment.NewLine
                    objectInfo += "ViewNumber: " + myElement.CurrentView.ToString() + System.Environment.NewLine
                    ' Items before index 9 are skipped. Each later item is cast with DirectCast
                    ' outside the inner Try, so an item that is not a DynamicPropertiesItem aborts
                    ' the whole report through the outer Catch. The item header is written once,
                    ' before its first property.
                    ii = 9
                    While (ii < myElement.GraphicItems.Count)
                        jj = 0
                        Dim headerWritten = False
                        Dim PropertyName As String
                        While (jj < DirectCast(myElement.GraphicItems(ii), ABB.xA.ProcessGraphics.Design.DynamicPropertiesItem).Properties.Count)
                            PropertyName = DirectCast(myElement.GraphicItems(ii), ABB.xA.ProcessGraphics.Design.DynamicPropertiesItem).Properties(jj).Name

                            If headerWritten = False Then
                                objectInfo += System.Environment.NewLine
                                headerWritten = True
                                objectInfo += (DirectCast(myElement.GraphicItems(ii), ABB.xA.ProcessGraphics.Design.DynamicPropertiesItem).Name + " Type =" + DirectCast(myElement.GraphicItems(ii), ABB.xA.ProcessGraphics.Design.DynamicPropertiesItem).TypeName & System.Environment.NewLine)
                            End If
                            ' Only a failure to format one property value is swallowed; that
                            ' property's line is simply left out.
                            Try
                                objectInfo += (DirectCast(myElement.GraphicItems(ii), ABB.xA.ProcessGraphics.Design.DynamicPropertiesItem).Name + "." + PropertyName + " =" + DirectCast(myElement.GraphicItems(ii), ABB.xA.ProcessGraphics.Design.DynamicPropertiesItem).Properties(jj).Value.GetPresentation(True, True, True, True) & System.Environment.NewLine)

                            Catch ex As Exception

                            End Try
                            jj += 1
                        End While
                        ii += 1
                    End While

                Next

                myElement.CurrentView = 0

                objectInfo += System.Environment.NewLine
                ' Fixed closing markers end the report text.
                objectInfo += "</CodeErrors> <NewLine>" + System.Environment.NewLine

                objectInfo += "</AssystSnap> </NewLine>" + System.Environment.NewLine

                objectInfo += "</AssystInfo>  </NewLine>" + System.Environment.NewLine

                objectInfo += "</PAGeneralInfoSettings>  </NewLine>" + System.Environment.NewLine

                If (mySystemAccess Is Nothing) Then
                    isDone = False
                Else
                    Dim tool As New Encryption.ViewLoader()
                    ' Alarm List aspects and codes UserDefined1 to UserDefined3 initialise the
                    ' monitor with genericElementId; all other aspects use
                    ' elementInstanceReference.
                    If (myAspect.AspectCategory.Name = "Alarm List") Or (Code = "UserDefined1") Or (Code = "UserDefined2") Or (Code = "UserDefined3") Then

                        tool.InitializeMonitor(mySystemAccess, GaugeViewer, genericElementId, New AfwDynamicGraphics.DisplayMessage(AddressOf MessageToDisplay))
                    Else

                        tool.InitializeMonitor(mySystemAccess, GaugeViewer, elementInstanceReference, New AfwDynamicGraphics.DisplayMessage(AddressOf MessageToDisplay))

                    End If
                    tool = Nothing
                End If


                ' The viewer is placed only when customViewLabel is empty; otherwise isDone is
                ' False and no timer starts, so no image is taken.
                If (GaugeViewer IsNot Nothing) Then

                    If (customViewLabel = [String].Empty) Then
                        GaugeViewer.ActionTopOfTabs()
                        ' Registers this window as the viewer's IViewPanelHost, whose members
                        ' below answer the viewer's queries.
                        GaugeViewer.SetHost(Me)
                        GaugeViewer.Margin = New Thickness(0)


                        GaugeViewer.Resize(New Windows.Size(Width, Height))
                        GaugeViewer.MaxWidth = assystWidth
                        GaugeViewer.MaxHeight = gaugeHeight
                        GaugeViewer.Background = Brushes.LightGray
                        _contentCanvas.Children.Clear()
                        _contentCanvas.Children.Add(GaugeViewer)
                        Canvas.SetLeft(GaugeViewer, 0)
                        Canvas.SetTop(GaugeViewer, 0)

                        ' The label strip is drawn only for widths above MinimumGraphicWidth, but
                        ' the height is extended by BarHeight in either case.
                        If (assystWidth > MinimumGraphicWidth) Then
                            Dim versionLabel As Label = New Label()
                            versionLabel.Background = Brushes.Transparent
                            versionLabel.Padding = New Thickness(0)
                            versionLabel.FontSize = 16
                            versionLabel.Height = BarHeight
                            versionLabel.Foreground = Brushes.Blue
                            versionLabel.Content = "FAT_STAT compliant Version " + emailAddress
                            Canvas.SetLeft(versionLabel, 0)
                            Canvas.SetTop(versionLabel, gaugeHeight)
                            _contentCanvas.Children.Add(versionLabel)

                        End If

                        ' These extended sizes are what GetCanvasGraphicSource later passes to
                        ' RenderBitmapSource.
                        gaugeHeight += BarHeight
                        assystWidth += 54

                        ' Create a new timer that will fire every 5 seconds
                        ' and add the event handler to handle the Tick event
                        CreateNewTimerStoppingOldOneIfNeeded()

                    Else
                        isDone = False
                    End If
                End If

                fileName = RootPath + fileName

                ' Opened in append mode, so each call adds another encrypted block after any
                ' existing content of the same file. The report is written now, before the timer's
                ' image capture.
                Dim writer As New StreamWriter(fileName, True)

                Dim cipher As New Encryption.TripleDesCipher(LabelPassword)

                objectInfo = cipher.Encrypt(objectInfo)

                writer.WriteLine(objectInfo)

                writer.Close()
                writer.Dispose()

            Catch ex As Exception
                isDone = False
            End Try
        End Sub
#End Region
#Region "Private methods"
        ''' <summary>
        ''' Reads the whole file and decrypts it with the given password; a CryptographicException
        ''' becomes the literal "EncryptionError", while file-access errors still propagate.
        ''' </summary>
        Public Function Decrypt(ByVal f As String, ByVal password As String) As String
            Dim reader As StreamReader = New StreamReader(f)
            Dim txt As String = reader.ReadToEnd()
            reader.Close()
            reader.Dispose()
            Dim cipher As New Encryption.TripleDesCipher(password)
            Try
                Return cipher.Decrypt(txt)
            Catch e As CryptographicException
                Return "EncryptionError"
            End Try
        End Function

        ''' <summary>
        ''' To get a snapshot of the gauge
        ''' </summary>
        ''' <param name="sourcePanel"></param>
        Private Sub GetCanvasGraphicSource(ByVal sourcePanel As Panel)
            ' Fixed URI under which the in-memory package is registered in PackageStore, so the
            ' XpsDocument opened with the same string can resolve it.
            Dim uriStr As String = "resourcelocater://FC_{46C1315E-A08C-49a3-ACD5-80B69A8B09E4}/_{6f22057b-f4bb-4caa-84e3-54CF30E65177}"
            Dim host As New Uri(uriStr)

            Try
                Dim xpsVisual As Visual = Nothing
                Using strm As New MemoryStream()

                    Dim pkg As Package = Package.Open(strm, FileMode.Create, FileAccess.ReadWrite)
                    ' AddPackage rejects a URI that is already registered, so the removal in
                    ' Finally is what lets the next capture reuse the same URI.
                    PackageStore.AddPackage(host, pkg)

                    Using doc As New XpsDocument(pkg, CompressionOption.Normal, uriStr)
                        ' The cast throws if the canvas's first child is not a
                        ' GraphicsViewerControl, which routes to the Catch and leaves imageToSave
                        ' Nothing.
                        Dim GV = DirectCast(sourcePanel.Children(0), AfwDynamicGraphics.GraphicsViewerControl).Context
                        xpsVisual = ConvertCanvasToVisual(doc, sourcePanel)
                        imageToSave = RenderBitmapSource(xpsVisual, assystWidth, gaugeHeight)
                    End Using
                End Using
            Catch ex As Exception
                ' Any failure in the XPS or render steps leaves imageToSave Nothing; the tick then
                ' fails while encoding.
                imageToSave = Nothing
            Finally
                ' remove the package from the PackageStore, by disposing only the package we would not allow Windows Garbage Collector to release
                ' the memory allocated for the resources currently in memory stream
                If PackageStore.GetPackage(host) IsNot Nothing Then
                    PackageStore.RemovePackage(host)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Image rendering heart
        ''' </summary>
        ''' <param name="gaugeVisual"></param>
        ''' <param name="imageWidth"></param>
        ''' <param name="imageHeight"></param>
        ''' <returns></returns>
        Private Function RenderBitmapSource(ByVal gaugeVisual As Visual, ByVal imageWidth As Double, ByVal imageHeight As Double) As BitmapSource
            ' Returns Nothing for a missing visual or a non-positive size. Pixel size is the
            ' layout size times PrecisionRatio, at 96 * PrecisionRatio DPI, so the image keeps its
            ' layout size but gains resolution: 254x144 units with a ratio of 2 give a
            ' 508x288-pixel bitmap at 192 DPI.
            Try
                If gaugeVisual Is Nothing Then
                    Return Nothing
                End If

                Dim renderTarget As RenderTargetBitmap = Nothing
                If imageWidth > 0 Then
                    If imageHeight > 0 Then

                        renderTarget = New RenderTargetBitmap(Convert.ToInt32(imageWidth * PrecisionRatio), Convert.ToInt32(imageHeight * PrecisionRatio), 96 * PrecisionRatio, 96 * PrecisionRatio, PixelFormats.Pbgra32)
                        Dim content = New ContentPresenter()
                        content.Content = gaugeVisual
                        content.Margin = New Thickness(0)
                        Dim viewbox = New Viewbox()
                        viewbox.Child = content
                        ' Stretch.Fill scales the page visual to exactly the requested width and
                        ' height, ignoring its own aspect ratio.
                        viewbox.Stretch = Stretch.Fill
                        ' force measure / arrange in case these are normally carried out by control's parent in app
                        ' (not in this simple sample)
                        viewbox.Measure(New Size(imageWidth, imageHeight))
                        ' The visual is arranged at the bitmap's origin, so it fills the bitmap.
                        viewbox.Arrange(New Rect(0, 0, imageWidth, imageHeight))
                        viewbox.UpdateLayout()
                        renderTarget.Render(viewbox)


                    End If
                End If

                Return renderTarget
            Catch ex As Exception
                ' Errors are rethrown as a plain Exception carrying the original text, which
                ' GetCanvasGraphicSource catches.
                Throw New System.Exception(ex.ToString())
            End Try
        End Function

        ''' <summary>
        ''' Returns the window containing this object, which is this window itself.
        ''' </summary>
        Public Function DewHost() As Window Implements AfwDynamicGraphics.IViewPanelHost.DewHost
            Return Window.GetWindow(Me)
        End Function

        Public Sub OnZoomFactorChanged(ByVal zoomFactor As Single) Implements AfwDynamicGraphics.IViewPanelHost.OnZoomFactorChanged
            ' do nothing for now.
        End Sub

        ''' <summary>
        ''' Releases storage, canvas, viewer and adapter in that order, then closes the window;
        ''' _contentCanvas is left Nothing, so GetGraphic cannot be called on this instance
        ''' afterwards.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If (myElementStorage IsNot Nothing) Then
                myElementStorage.Dispose()
                myElementStorage = Nothing
            End If
            If (myElement IsNot Nothing) Then
                myElement = Nothing
            End If
            If (_contentCanvas IsNot Nothing) Then
                _contentCanvas.Children.Clear()
                _contentCanvas = Nothing
            End If
            If (GaugeViewer IsNot Nothing) Then

                Dim disposableGauge As IDisposable = GaugeViewer
                If disposableGauge IsNot Nothing Then
                    disposableGauge.Dispose()
                End If
                GaugeViewer.Dispose()
                GaugeViewer = Nothing
            End If
            If (mySystemAccess IsNot Nothing) Then

                Dim systemDisposable As IDisposable = mySystemAccess
                If systemDisposable IsNot Nothing Then
                    systemDisposable.Dispose()
                End If
                mySystemAccess.Dispose()
                mySystemAccess = Nothing
            End If
            Me.Close()
        End Sub

        ''' <summary>
        ''' Stopping the timer and removing its handler makes each armed timer fire only once.
        ''' </summary>
        Private Sub imageCaptureTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            timer.Stop()
            timer.IsEnabled = False
            RemoveHandler timer.Tick, AddressOf imageCaptureTimer_Tick

            GetCanvasGraphicSource(_contentCanvas)

            Dim pngEncoder As BitmapEncoder
            pngEncoder = New PngBitmapEncoder()

            Dim fileName As String

            Try
                ' Create a stream for the image
                fileName = myABBObject.Name() + "_" + myABBAspect.Name + "_" + myABBObject.id.ToString + "_" + myABBAspect.id.ToString + ".xps"

                fileName = fileName.Replace("|", "_")
                fileName = fileName.Replace("\", "_")
                fileName = fileName.Replace("/", "_")
                fileName = fileName.Replace("?", "_")
                fileName = fileName.Replace("*", "_")
                fileName = fileName.Replace(":", "_")
                fileName = fileName.Replace("<", "_")
                fileName = fileName.Replace(">", "_")
                fileName = fileName.Replace("""", "_")

                fileName = RootPathSnapshot + fileName

                ' The file is created and truncated before encoding, so a Nothing imageToSave
                ' makes BitmapFrame.Create throw into the empty Catch and leaves an empty file
                ' behind.
                Using stream As FileStream = New FileStream(fileName, FileMode.Create)
                    ' Save the image to the stream
                    pngEncoder.Frames.Add(BitmapFrame.Create(imageToSave))
                    pngEncoder.Save(stream)
                End Using

            Catch ex As Exception
            End Try

            ' We are done so close
            isDone = True
        End Sub

        ''' <summary>
        ''' Disables and drops any earlier timer, so only one capture is pending, then arms a new
        ''' five-second timer on the current dispatcher; its tick runs only while that dispatcher
        ''' processes messages.
        ''' </summary>
        Private Sub CreateNewTimerStoppingOldOneIfNeeded()
            If timer IsNot Nothing Then
                timer.IsEnabled = False
                timer.Stop()
                timer = Nothing
            End If


            ' Create a new timer that will fire every 5 seconds
            timer = New DispatcherTimer()

            ' Add the event handler to handle the Tick event
            AddHandler timer.Tick, New EventHandler(AddressOf imageCaptureTimer_Tick)
            timer.Interval = New TimeSpan(0, 0, 0, 5, 0)

            ' Start the timer
            timer.Start()
        End Sub

        ''' <summary>
        ''' Empty handler passed to InitializeMonitor, so every message the viewer reports is
        ''' discarded.
        ''' </summary>
        Private Sub MessageToDisplay(ByVal type As AfwDynamicGraphics.DisplayMessageType, ByVal domain As String, ByVal msg As String, ByVal scope As Boolean, ByVal lifespan As Boolean)

        End Sub


        ''' <summary>
        ''' Writes the canvas through an XpsDocumentWriter into the package as a fixed document and
        ''' returns the visual of its first page; errors are rewrapped the same way as in
        ''' RenderBitmapSource.
        ''' </summary>
        Private Function ConvertCanvasToVisual(ByVal xpsDoc As XpsDocument, ByVal graphicsCanvas As UIElement) As Visual
            Try
                ' Convert canvas to visual(UIElement) through XpsDocumentWriter
                Dim xdw As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(xpsDoc)
                xdw.Write(graphicsCanvas)

                Dim xpsPages As FixedDocumentSequence = xpsDoc.GetFixedDocumentSequence()
                Return xpsPages.DocumentPaginator.GetPage(0).Visual
            Catch ex As Exception
                Throw New System.Exception(ex.ToString())
            End Try
        End Function
        ''' <summary>
        ''' These host answers are constants, so the viewer always sees this host as active, iconic
        ''' and visible.
        ''' </summary>
        Public Function IsActiveForm() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsActiveForm
            Return True
        End Function

        Public Function IsIconic() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsIconic
            Return True
        End Function

        Public Function IsVisible() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsVisible
            Return True
        End Function

#End Region
    End Class
End Namespace
