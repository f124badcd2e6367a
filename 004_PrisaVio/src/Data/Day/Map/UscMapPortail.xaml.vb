' Hosts the PortailVALVOBEX web map in a WebView2 control and draws the bound DayViewModel's
' markers and waypoints on it as GeoJSON circle layers. Construction starts the WebView2
' environment and a background login, and the login cookies are copied into the browser before the
' portal is opened. Each successful navigation defines the map sources, layers and zoom helper in
' the page, then Refresh fills them from the view model. Clicks on markers return a timestamp to
' the view model, while highlight changes are posted as messages that a document-created script
' turns into a yellow marker.
Imports System.ComponentModel
Imports System.Globalization
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json.Linq
Imports EvneTia

Namespace Data.Day.Map
    ''' <summary>
    ''' WPF user control whose XAML supplies the WebView2 instance named webView. Every script call
    ''' below assumes the page exposes map, $, Cookies, measureControl, machines and
    ''' getDisplayAttributes.
    ''' </summary>
    Public Class UscMapPortail
        ''' <summary>
        ''' The nested classes mirror GeoJSON shapes, and their lower-case property names become the
        ''' JSON keys when JsonConvert serializes them.
        ''' </summary>
        Private Class Point
            Property type = "Point"
            Property coordinates As Double()
        End Class

        Private Class Feature
            Property type = "Feature"
            Property geometry As Point
            Property properties As Dictionary(Of String, Object)
        End Class

        Private Class FeatureCollection
            Property type = "FeatureCollection"
            Property features As List(Of Feature)
        End Class

        ''' <summary>
        ''' Wrapper in the form a map source definition takes: a type of geojson plus its data.
        ''' </summary>
        Private Class GeoJSON
            Property type = "geojson"
            Property data As FeatureCollection
        End Class

        ''' <summary>
        ''' Maps the view model's French colour names to hex colours for waypoint circles, and
        ''' Refresh falls back to the "default" entry for any name not found here.
        ''' </summary>
        Dim _waypointColors As New Dictionary(Of String, String)
        ''' <summary>
        ''' Refresh awaits this task so that the control is always initialized with the environment
        ''' created in the constructor.
        ''' </summary>
        Private _createEnvironmentTask As Task(Of CoreWebView2Environment)
        ''' <summary>
        ''' Id of the script registered for document creation, kept so the next navigation can
        ''' unregister it before adding a new one.
        ''' </summary>
        Private _documentCreatedScriptId As String
        ''' <summary>
        ''' The login request starts as soon as the control is constructed, using whatever
        ''' credentials are saved at that moment. OnConfigChanged replaces it when the settings
        ''' change.
        ''' </summary>
        Private _loginTask As Task(Of IEnumerable(Of Cookie)) = StartLoginTask()

        Public ReadOnly Property DayViewModel As DayViewModel
            Get
                ' Returns Nothing when DataContext is empty or holds another type, so every caller
                ' must check for Nothing.
                Return If(DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is DayViewModel, DirectCast(DataContext, DayViewModel), Nothing)
            End Get
        End Property

        Public Sub New()
            InitializeComponent()

            ' Keys must be unique, because Dictionary.Add throws on a duplicate key and the
            ' constructor would fail.
            _waypointColors.Add("default", "#8CA800")
            _waypointColors.Add("Bleu foncé", "#004DA8")
            _waypointColors.Add("Bleu moyen", "#00C5FF")
            _waypointColors.Add("Bleu pâle", "#BEE8FF")
            _waypointColors.Add("Gris foncé", "#686868")
            _waypointColors.Add("Gris moyen", "#B2B2B2")
            _waypointColors.Add("Gris pâle", "#E1E1E1")
            _waypointColors.Add("Jaune", "#FFFF73")
            _waypointColors.Add("Marron", "#894444")
            _waypointColors.Add("Mauve", "#C500FF")
            _waypointColors.Add("Noir", "#000000")
            _waypointColors.Add("Olive", "#89CD66")
            _waypointColors.Add("Orange brûlé", "#E69800")
            _waypointColors.Add("Rose", "#FF73DF")
            _waypointColors.Add("Rouge", "#E60000")
            _waypointColors.Add("Vert foncé", "#00734C")
            _waypointColors.Add("Vert forêt", "#89CD66")
            _waypointColors.Add("Vert moyen", "#4CE600")
            _waypointColors.Add("Vert pâle", "#D3FFBE")

            ' The user data folder must exist before the WebView2 environment is created in it.
            If Not IO.Directory.Exists(File.AppDataPath) Then IO.Directory.CreateDirectory(File.AppDataPath)

            ' The browser language follows the app setting: French gives "fr", and every other
            ' language gives "en".
            _createEnvironmentTask = CoreWebView2Environment.CreateAsync(Nothing, File.AppDataPath, New CoreWebView2EnvironmentOptions(Nothing,
                                                                                                                                        If(My.Settings.Language = Localization.Languages.French, "fr", "en")))

            ' Refresh waits for the environment and then clears or fills the layers; the
            ' DataContext may still be empty at this point.
            Refresh()
        End Sub

        Private ReadOnly Property URL As String
            Get
                Return $"https://{PortailVALVOBEXManager.Host}"
            End Get
        End Property

        ''' <summary>
        ''' Handlers are removed from the old view model before being added to the new one, so a
        ''' replaced view model no longer drives this map and each event is handled only once.
        ''' </summary>
        Private Sub UscMap2_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
            If e.OldValue IsNot Nothing AndAlso TypeOf (e.OldValue) Is DayViewModel Then
                Dim viewModel As DayViewModel = DirectCast(e.OldValue, DayViewModel)
                RemoveHandler viewModel.PropertyChanged, AddressOf DayViewModel_PropertyChanged
                RemoveHandler viewModel.ZoomToSelectedMarkers, AddressOf DayViewModel_OnSelectionChanged
            End If

            If e.NewValue IsNot Nothing AndAlso TypeOf (e.NewValue) Is DayViewModel Then
                Dim viewModel As DayViewModel = DirectCast(e.NewValue, DayViewModel)
                AddHandler viewModel.PropertyChanged, AddressOf DayViewModel_PropertyChanged
                AddHandler viewModel.ZoomToSelectedMarkers, AddressOf DayViewModel_OnSelectionChanged
            End If

            ' A redraw is done only once the control is loaded; before then, the constructor's
            ' Refresh and the first navigation cover the initial draw.
            If IsLoaded Then Refresh()
        End Sub

        Private Sub DayViewModel_OnSelectionChanged(sender As Object, e As EventArgs)
            Refresh()
        End Sub

        Private Sub DayViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only highlight changes are handled here, and the full redraw comes through the
            ' ZoomToSelectedMarkers event instead.
            If e.PropertyName = NameOf(DayViewModel.MapMarkerHighlight) Then
                RefreshMapMarkerHighlight()
            End If
        End Sub

        ''' <summary>
        ''' Sends the highlight to the page script registered in WebView_OnNavigationStarting. An
        ''' empty string hides the yellow marker, and a JSON pair [X, Y] moves it, for example X =
        ''' -73.5, Y = 45.5 gives "[-73.5,45.5]", which the script uses as [lng, lat].
        ''' </summary>
        Private Sub RefreshMapMarkerHighlight()
            If webView.CoreWebView2 Is Nothing Then Return
            Dim vm = Me.DayViewModel
            If vm Is Nothing Then
                webView.CoreWebView2.PostWebMessageAsString("")
                Return
            End If

            If vm.MapMarkerHighlight Is Nothing Then
                webView.CoreWebView2.PostWebMessageAsString("")
                Return
            End If

            webView.CoreWebView2.PostWebMessageAsJson(JsonConvert.SerializeObject(New Double() {vm.MapMarkerHighlight.XCoord, vm.MapMarkerHighlight.YCoord}))
        End Sub

        Private Sub UscMapPortail_OnLoaded(sender As Object, e As RoutedEventArgs)
            ' OnConfigSaved is shared, so the handler is attached only while the control is loaded
            ' and detached again on unload.
            AddHandler Config.WndConfig.OnConfigSaved, AddressOf OnConfigChanged
        End Sub

        Private Sub UscMapPortail_OnUnloaded(sender As Object, e As RoutedEventArgs)
            RemoveHandler Config.WndConfig.OnConfigSaved, AddressOf OnConfigChanged
        End Sub

        Private Async Sub WebView_OnCoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs)
            Try
                Await webView.EnsureCoreWebView2Async(Nothing)

                Dim cultureName As String = CultureInfo.CurrentCulture.TwoLetterISOLanguageName
                ' Culture cookie in the ASP.NET Core form c=xx|uic=xx, for example "c=fr|uic=fr"
                ' under a French culture, so the portal renders in the current language.
                Dim cultureCookie As CoreWebView2Cookie = webView.CoreWebView2.CookieManager.CreateCookie(".AspNetCore.Culture", $"c={cultureName}|uic={cultureName}", PortailVALVOBEXManager.Host, "/")
                webView.CoreWebView2.CookieManager.AddOrUpdateCookie(cultureCookie)

                ' Existing cookies are read first so that the two defaults below are only written
                ' when absent, which keeps any value the user has already changed in the portal.
                Dim cookies = Await webView.CoreWebView2.CookieManager.GetCookiesAsync(URL)

                If Not cookies.Any(Function(c As CoreWebView2Cookie) c.Name = "service-layer") Then
                    Dim cookie As CoreWebView2Cookie = webView.CoreWebView2.CookieManager.CreateCookie("service-layer", "services-bing-layer", PortailVALVOBEXManager.Host, "/")
                    webView.CoreWebView2.CookieManager.AddOrUpdateCookie(cookie)
                End If

                If Not cookies.Any(Function(c As CoreWebView2Cookie) c.Name = "table-of-content-visible") Then
                    ' The Boolean is converted to the string "False" as the cookie value.
                    Dim cookie As CoreWebView2Cookie = webView.CoreWebView2.CookieManager.CreateCookie("table-of-content-visible", False, PortailVALVOBEXManager.Host, "/")
                    webView.CoreWebView2.CookieManager.AddOrUpdateCookie(cookie)
                End If

                ' The page's click handler posts the clicked feature's TimeStamp, which Refresh
                ' serialized as a JSON date. That date is used as both the start and the end of
                ' the selection.
                AddHandler webView.CoreWebView2.WebMessageReceived,
                    Sub(o, args)
                        Dim timeStamp As Date = JsonConvert.DeserializeObject(Of Date)(args.WebMessageAsJson)
                        DayViewModel.SelectByTime(timeStamp, timeStamp)
                    End Sub

                ' Copies the login cookies and then navigates; that navigation triggers
                ' NavigationStarting and NavigationCompleted for the first page load.
                Await RefreshLoginCookie()
            Catch ex As Exception

            End Try
        End Sub

        Private Async Sub WebView2_OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
            If e.IsSuccess Then
                ' This defines the two sources, their layers and the zoom helper after each
                ' successful navigation. The page itself must supply map, $, measureControl and
                ' getDisplayAttributes. The top-level let bindings (prisaVioSw, prisaVioNe,
                ' prisaVioBounds) are what the scripts in Refresh assign later. Zoom padding is
                ' 10% of the map width on each side, e.g. 80 px for an 800 px map, with zoom
                ' capped at 15. A click is tested against a 10 px box, 5 px on each side of the
                ' pointer.
                Dim res = Await webView.CoreWebView2.ExecuteScriptWithResultAsync("
                map.addSource('dalnorel-windows-waypoints', { 'type':'geojson', promoteId:'id', 'data':{'type':'FeatureCollection', 'features':[]}});
                map.addLayer({'id':'dalnorel-windows-waypoints', metadata:{'display-name':'Waypoint'}, 'type':'circle', 'source':'dalnorel-windows-waypoints', 'paint':{'circle-color':['get', 'color'], 'circle-radius':20, 'circle-stroke-width':1  }});
                map.addSource('dalnorel-windows', { 'type':'geojson', 'data':{'type':'FeatureCollection', 'features':[]}});
                map.addLayer({'id':'dalnorel-windows', 'type':'circle', 'source':'dalnorel-windows',layout:{'circle-sort-key':['case', ['==', ['get', 'IsSelected'], true], 1 ,0]}, 'paint':{'circle-color':['case', ['==', ['get', 'IsSelected'], true], '#00FFFF' ,'#FF0000']}});

                async function zoomToBoundsPrisaVio(bounds) {
                    const mapWidth = $('#map').width()

                    let padding = mapWidth * 0.1

                    const options = {
                        padding: { top: padding, bottom: padding, left: padding, right: padding },
                        maxZoom: 15
                    }

                        options.duration = 500
                    map.fitBounds(bounds, options)
                }


                let originalGetDisplayAttributes = getDisplayAttributes;
                getDisplayAttributes = function(feature){
                    if(feature.source === 'dalnorel-windows-waypoints')
                    {
                        const attributes = {}
                        attributes.Description = feature.properties.ident
                        return attributes
                    }
                    else
                    {
                        return originalGetDisplayAttributes(feature)
                    }
                }

                let prisaVioSw;
                let prisaVioNe;
                let prisaVioBounds;

                map.on('mouseenter', 'dalnorel-windows', function () {
                    map.getCanvas().style.cursor = 'pointer'
                })

                map.on('mousemove', 'dalnorel-windows', function () {
                    map.getCanvas().style.cursor = 'pointer'
                })

                map.on('mouseleave', 'dalnorel-windows', function () {
                     map.getCanvas().style.cursor = ''
                })

                map.on('click', async (e) => {
                    if (measureControl.isMeasuring()) {
                        return
                    }
    
                    const tolerance = 10 //px

                    const halfWidth = tolerance / 2
                    const bbox = [
                        [e.point.x - halfWidth, e.point.y - halfWidth],
                        [e.point.x + halfWidth, e.point.y + halfWidth]
                    ]

                    const features = map.queryRenderedFeatures(bbox, { layers: ['dalnorel-windows'] })
                    if (features.length === 0) {
                        return
                    }
	
                    
                    window.chrome.webview.postMessage(features[0].properties.TimeStamp)
                })
                ")

                ' Navigation replaces the page, so the newly created empty sources are filled
                ' again from the view model.
                Refresh()
            End If
        End Sub

        ''' <summary>
        ''' Replaces the data of a map source that the post-navigation script created. A Nothing
        ''' collection is sent as an empty FeatureCollection so the layer is cleared.
        ''' </summary>
        Private Async Function SetLayerData(layerName As String, data As FeatureCollection) As Task
            Dim jsonData As String

            If data Is Nothing Then
                jsonData = "{type:'FeatureCollection', features:[]}"
            Else
                jsonData = JsonConvert.SerializeObject(data)
            End If

            ' layerName is inserted directly into the script, so it must be one of the source ids
            ' defined after navigation.
            Await webView.ExecuteScriptAsync($"map.getSource('{layerName}').setData({jsonData});")
        End Function

        ''' <summary>
        ''' Rebuilds both layers from the view model. Without a view model both are cleared; markers
        ''' also move the camera, while waypoints only replace their data.
        ''' </summary>
        Private Async Sub Refresh()
            Try
                Await webView.EnsureCoreWebView2Async(Await _createEnvironmentTask)

                Dim vm = Me.DayViewModel

                If vm Is Nothing Then
                    Await SetLayerData("dalnorel-windows", Nothing)
                    Await SetLayerData("dalnorel-windows-waypoints", Nothing)
                    Return
                End If

                ' Each marker carries its timestamp for the click round trip and its selection
                ' flag, which the layer uses for cyan versus red colour and for drawing order.
                If vm.MapMarkers.Any Then
                    Dim fc = New FeatureCollection
                    Dim feats = New List(Of Feature)
                    For Each m In vm.MapMarkers
                        Dim feat = New Feature With {
                            .geometry = New Point With {
                                .coordinates = {m.XCoord, m.YCoord}
                            },
                            .properties = New Dictionary(Of String, Object)
                        }
                        feat.properties("TimeStamp") = m.TimeStamp
                        feat.properties("IsSelected") = m.IsSelected
                        feat.properties("IsExcluded") = m.IsExcluded
                        feats.Add(feat)
                    Next

                    fc.features = feats
                    ' The camera frames the selected markers when there are any, and otherwise
                    ' every marker. For example, selections at (-73.6, 45.5) and (-73.4, 45.6)
                    ' give a south-west corner of (-73.6, 45.5) and a north-east corner of (-73.4,
                    ' 45.6).
                    Dim selectedMarkers = DayViewModel.MapMarkers.Where(Function(m) m.IsSelected).ToList

                    Dim swLng As Double
                    Dim swLat As Double
                    Dim neLng As Double
                    Dim neLat As Double

                    If selectedMarkers.Any Then
                        swLng = selectedMarkers.Min(Function(m) m.XCoord)
                        swLat = selectedMarkers.Min(Function(m) m.YCoord)
                        neLng = selectedMarkers.Max(Function(m) m.XCoord)
                        neLat = selectedMarkers.Max(Function(m) m.YCoord)
                    Else
                        swLng = DayViewModel.MapMarkers.Min(Function(m) m.XCoord)
                        swLat = DayViewModel.MapMarkers.Min(Function(m) m.YCoord)
                        neLng = DayViewModel.MapMarkers.Max(Function(m) m.XCoord)
                        neLat = DayViewModel.MapMarkers.Max(Function(m) m.YCoord)
                    End If

                    ' The marker data is set before the camera moves, so the fitted view already
                    ' shows the new markers.
                    Await SetLayerData("dalnorel-windows", fc)
                    ' Doubles go through JsonConvert so they are written with a dot decimal
                    ' separator whatever the current culture; a culture with a decimal comma would
                    ' otherwise break the script.
                    Await webView.ExecuteScriptAsync($"prisaVioSw = new maplibregl.LngLat({JsonConvert.SerializeObject(swLng)}, {JsonConvert.SerializeObject(swLat)});")
                    Await webView.ExecuteScriptAsync($"prisaVioNe = new maplibregl.LngLat({JsonConvert.SerializeObject(neLng)}, {JsonConvert.SerializeObject(neLat)});")
                    ' These assign to the let bindings that the post-navigation script declared,
                    ' so they depend on that script having run on the current page.
                    Await webView.ExecuteScriptAsync($"prisaVioBounds = new maplibregl.LngLatBounds(prisaVioSw, prisaVioNe);")
                    ' The zoom caps at level 15, so a single marker, whose corners are equal,
                    ' still gives a finite zoom.
                    Await webView.ExecuteScriptAsync($"zoomToBoundsPrisaVio(prisaVioBounds, true);")
                Else
                    Await SetLayerData("dalnorel-windows", Nothing)
                End If

                If vm.Waypoints.Any Then
                    Dim fc = New FeatureCollection
                    Dim feats = New List(Of Feature)
                    For Each wp In vm.Waypoints
                        Dim feat = New Feature With {
                            .geometry = New Point With {
                                .coordinates = {wp.XCoord, wp.YCoord}
                            },
                            .properties = New Dictionary(Of String, Object)
                        }
                        ' A colour name missing from the table uses the "default" colour, for
                        ' example "Bleu" gives "#8CA800".
                        feat.properties("color") = If(_waypointColors.ContainsKey(wp.Color), _waypointColors(wp.Color), _waypointColors("default"))
                        ' The index becomes the feature id that the source promotes, for example
                        ' the third waypoint gets 2. IndexOf returns the first match, so equal
                        ' waypoints share an id.
                        feat.properties("id") = vm.Waypoints.IndexOf(wp)
                        ' The label is shown as the feature's Description through the
                        ' getDisplayAttributes override defined after navigation.
                        feat.properties("ident") = wp.Label
                        feats.Add(feat)
                    Next

                    fc.features = feats
                    Await SetLayerData("dalnorel-windows-waypoints", fc)
                Else
                    Await SetLayerData("dalnorel-windows-waypoints", Nothing)
                End If
            Catch

            End Try
        End Sub

        ''' <summary>
        ''' Only one document-created script is kept registered: the previous one is removed before
        ''' a new one is built for this navigation.
        ''' </summary>
        Private Async Sub WebView_OnNavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
            If _documentCreatedScriptId IsNot Nothing Then
                webView.CoreWebView2.RemoveScriptToExecuteOnDocumentCreated(_documentCreatedScriptId)
                _documentCreatedScriptId = Nothing
            End If
            Dim hideMachinesScriptPortionStr As String
            ' For this account, the portal needs a client id. Without one, no script is registered
            ' for the navigation.
            If My.Settings.PortailVALVOBEXUsername = "admin@portal.example" Then
                Dim clientName = FTP.FTPManager.GetClientID()
                If String.IsNullOrEmpty(clientName) Then Return

                ' When the page has no selected client, the timestamp cookies are cleared and the
                ' page is redirected to the client request page for this client. When a client is
                ' selected, the page header is removed as in the other branch.
                hideMachinesScriptPortionStr =
                $"if($('#SelectedClientID').val() === '') 
                      {{
                          Cookies.remove('start-timestamp'); 
                          Cookies.remove('end-timestamp');
                          window.location.href = '/Identity/Account/RequestClient?client={clientName}';
                          return;
                      }}
                      else
                      {{
                          const header= document.querySelectorAll('header')
                          if(header.length === 1)
                          {{
                              header[0].remove();
                          }}
                      }}"

            Else
                ' Removes the page header only when the document has exactly one header element.
                hideMachinesScriptPortionStr =
                $"const header= document.querySelectorAll('header')
                          if(header.length === 1)
                          {{
                              header[0].remove();
                          }}"
            End If

            ' The message listener creates the 16 px highlight marker on the first message and
            ' then shows, moves or removes it, adding it to the map only when it is not already
            ' attached. On DOMContentLoaded, the first visit stores every machine (name followed
            ' by id) in the unchecked-machines cookie for a year; later visits keep the stored
            ' list.
            _documentCreatedScriptId = Await webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync($"
            window.chrome.webview.addEventListener('message',  function (event) {{
                if(typeof map.prisaVioHighlightMarker === 'undefined')
                {{
                    let prisaVioHighlightMarkerElement = document.createElement('div');
                    prisaVioHighlightMarkerElement.className = 'marker';
                    prisaVioHighlightMarkerElement.style.height = '16px';
                    prisaVioHighlightMarkerElement.style.width = '16px';
                    prisaVioHighlightMarkerElement.style['background-image'] = ""url(\""data:image/svg+xml,%3Csvg height='16' width='16' xmlns='http://www.w3.org/2000/svg'%3E%3Ccircle r='7' cx='8' cy='8' fill='yellow' stroke='black' stroke-width='1' /%3E%3C/svg%3E\"")"";
                    prisaVioHighlightMarkerElement.style.display = 'inline-block';
                    map.prisaVioHighlightMarker= new maplibregl.Marker({{element: prisaVioHighlightMarkerElement}});
                }}

                const coord = event.data;
                if(coord === '')
                {{
                    map.prisaVioHighlightMarker.remove();
                }}
                else
                {{
                    map.prisaVioHighlightMarker.setLngLat(coord);
                    if(!map.prisaVioHighlightMarker._map)
                    {{
                        map.prisaVioHighlightMarker.addTo(map);
                    }}
                }}
            }});

            addEventListener('DOMContentLoaded', (event) => {{
                {hideMachinesScriptPortionStr}

                if(!Cookies.get('unchecked-machines'))
                {{
                    const machinesToHide = []
                    for (const machine of  machines)
                    {{
                        machinesToHide.push( machine.name + machine.id)
                    }}
                    Cookies.set('unchecked-machines', JSON.stringify(machinesToHide), {{ expires: 365 }})
                }}
            }});
            ")

        End Sub

        ''' <summary>
        ''' Saved settings may hold new credentials, so a fresh login is started and its cookies are
        ''' copied before the portal is reloaded.
        ''' </summary>
        Private Async Sub OnConfigChanged(sender As Object, e As EventArgs)
            Try
                _loginTask = StartLoginTask()
                Await RefreshLoginCookie()
            Catch ex As Exception
                ' Any other failure, including a rejected login, is shown to the user in a message
                ' box.
                If TypeOf (ex.InnerException) Is COMException AndAlso DirectCast(ex.InnerException, COMException).ErrorCode = -2147019873 Then 'Webview2 runtime incorrect
                Else
                    MessageBox.Show(Application.Current.MainWindow, ex.Message, Application.Current.MainWindow.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End Try
        End Sub

        Private Async Function StartLoginTask() As Task(Of IEnumerable(Of Cookie))
            ' The login is a form-encoded POST of Email and the decrypted Password. Cookies set by
            ' the response are collected in the handler's own container.
            Dim loginUri As String = URL & "/api/auth/identityLogin"

            Dim values = {
                New KeyValuePair(Of String, String)("Email", My.Settings.PortailVALVOBEXUsername),
                New KeyValuePair(Of String, String)("Password", PortailVALVOBEXManager.DecryptStringToPlain(My.Settings.PortailVALVOBEXPassword))
            }
            Dim content As New FormUrlEncodedContent(values)

            Dim handler = New HttpClientHandler
            handler.CookieContainer = New CookieContainer
            Using client = New HttpClient(handler)
                Dim result = Await client.PostAsync(loginUri, content)
                If result.IsSuccessStatusCode Then
                    ' On success, only the cookies that apply to the login URI are returned, and
                    ' RefreshLoginCookie copies them into the browser.
                    Return handler.CookieContainer.GetCookies(New Uri(loginUri)).OfType(Of Cookie)
                ElseIf result.StatusCode = HttpStatusCode.NotFound Then
                    ' A 404 gives no cookies, so the portal is opened without a login session
                    ' rather than failing.
                    Return New List(Of Cookie)
                Else
                    ' Every other status is raised as a localized error, which reaches the caller
                    ' when the task is awaited.
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEXAvecLesInformationsSpécifiésVeuillezVérifierVotreNomDUsagerEtVotreMotDePasse)
                End If
            End Using
        End Function

        ''' <summary>
        ''' Empty credentials clear every browser cookie, including the culture and layer defaults,
        ''' and skip navigation, so the portal is not opened.
        ''' </summary>
        Private Async Function RefreshLoginCookie() As Task
            If String.IsNullOrEmpty(My.Settings.PortailVALVOBEXUsername) OrElse String.IsNullOrEmpty(My.Settings.PortailVALVOBEXPassword) Then
                webView.CoreWebView2.CookieManager.DeleteAllCookies()
                Return
            End If

            ' Awaiting the login task raises any login failure to the caller. OnConfigChanged
            ' reports such failures to the user, and the initialization handler catches them.
            For Each cookie In Await _loginTask
                Dim cookieObj As CoreWebView2Cookie = webView.CoreWebView2.CookieManager.CreateCookie(cookie.Name, cookie.Value, cookie.Domain, cookie.Path)
                webView.CoreWebView2.CookieManager.AddOrUpdateCookie(cookieObj)
            Next

            ' Navigating triggers the NavigationStarting and NavigationCompleted handlers, which
            ' register the page script and rebuild the map layers.
            webView.CoreWebView2.Navigate(URL)

            'Because of stupid redirects on the Portail VALVOBEX, we need to wait 2 seconds
            If My.Settings.PortailVALVOBEXUsername.ToLower = "admin@portal.example" Then
                Await Task.Delay(2000)
                webView.CoreWebView2.Navigate(URL)
            End If
        End Function
    End Class
End Namespace
