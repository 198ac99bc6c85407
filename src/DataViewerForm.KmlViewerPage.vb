' Builds a complete, self-contained HTML page that shows a KML track on a Leaflet map. The page is
' returned as a string, presumably for the form's WebView2 control. The KML text, the file name
' and three user settings are baked into the page when it is generated; everything after that runs
' in the page's own script. In that script, drawFlightTrack parses the embedded KML, draws the
' track and markers, and then feeds the altitude scale and the altitude profile. The profile and
' scale share one list of track points and one scrub position between 0 and 1. Basemap and colour
' choices are posted back to the host page through the WebView2 message bridge.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports System.Management
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports Microsoft.Web.WebView2.Core

Partial Public Class DataViewerForm
    Inherits Form

    ''' <summary>
    ''' Returns the full HTML document as one string. The caller chooses where to load it. Nothing
    ''' here touches the file system. The KML is read only by the page's script, so malformed KML
    ''' shows an empty map rather than raising an exception in .NET.
    ''' </summary>
    Private Function GenerateLeafletKMLViewer(kmlContent As String, fileName As String) As String
        ' Escape the KML content for JavaScript string
        Dim escapedKml = JsonSerializer.Serialize(kmlContent)
        ' The file name appears twice as HTML text, in the title and in the info panel, so it is
        ' HTML-encoded once here and reused.
        Dim encodedFileName = System.Net.WebUtility.HtmlEncode(fileName)

        ' The page is built line by line. The only values spliced in at run time are the encoded
        ' file name, the three settings flags and the serialised KML.
        Dim html As New StringBuilder()
        html.AppendLine("<!DOCTYPE html>")
        html.AppendLine("<html>")
        html.AppendLine("<head>")
        html.AppendLine("    <title>KML Viewer - " & encodedFileName & "</title>")
        html.AppendLine("    <meta charset='utf-8' />")
        html.AppendLine("    <link rel='stylesheet' href='https://unpkg.com/leaflet@1.9.4/dist/leaflet.css' />")
        html.AppendLine("    <script src='https://unpkg.com/leaflet@1.9.4/dist/leaflet.js'></script>")
        html.AppendLine("    <style>")
        html.AppendLine("        body { margin: 0; padding: 0; font-family: Arial, sans-serif; }")
        ' The shell is a full-height flex column. The map takes the remaining space, and the
        ' altitude profile panel sits below it when shown. min-height: 0 lets the map shrink
        ' instead of overflowing when the panel appears.
        html.AppendLine("        #map-shell { width: 100%; height: 100vh; display: flex; flex-direction: column; min-height: 0; }")
        html.AppendLine("        #map { flex: 1; min-height: 0; width: 100%; position: relative; }")
        html.AppendLine("        .info-panel { position: absolute; top: 10px; right: 10px; z-index: 1000; background: white; padding: 10px; border-radius: 5px; box-shadow: 0 2px 10px rgba(0,0,0,0.1); max-width: 320px; font-size: 12px; }")
        html.AppendLine("        .info-panel p { margin: 5px 0; font-size: 12px; }")
        html.AppendLine("        /* Place basemap toggle horizontally next to zoom (+/-) */")
        ' Leaflet stacks controls in a corner vertically by default. Making the top-left corner a
        ' flex row puts the custom control group to the right of the zoom buttons.
        html.AppendLine("        #map .leaflet-top.leaflet-left { display: flex; flex-direction: row; align-items: flex-start; gap: 10px; }")
        html.AppendLine("        .map-track-controls { display: flex; flex-direction: row; align-items: flex-start; gap: 6px; }")
        html.AppendLine("        .basemap-toggle-control a { min-width: 58px; text-align: center; font-size: 12px; font-weight: 600; }")
        html.AppendLine("        .colour-toggle-control a { min-width: 104px; text-align: center; font-size: 11px; font-weight: 600; white-space: nowrap; padding: 0 6px; }")
        ' The altitude scale is hidden until updateAltitudeScale has a valid range. Its fixed top
        ' and bottom offsets keep it clear of the zoom control and of the profile panel.
        ' pointer-events: none lets map drags pass through it.
        html.AppendLine("        .alt-scale { position: absolute; left: 10px; top: 118px; bottom: 168px; z-index: 1001; pointer-events: none; display: none; }")
        html.AppendLine("        .alt-scale-inner { display: flex; flex-direction: row; align-items: stretch; gap: 8px; height: 100%; max-width: 118px; }")
        html.AppendLine("        .alt-scale-bar-wrap { flex: 0 0 16px; display: flex; align-items: stretch; min-height: 0; }")
        html.AppendLine("        .alt-scale-bar-stack { position: relative; flex: 1; width: 16px; display: flex; flex-direction: column; min-height: 80px; }")
        html.AppendLine("        .alt-scale-bar { flex: 1; width: 100%; min-height: 0; border-radius: 4px; box-shadow: 0 0 0 1px rgba(0,0,0,0.45), inset 0 0 0 1px rgba(255,255,255,0.25); background: rgb(0,255,0); }")
        ' translateY(50%) centres the marker bar on its bottom percentage, so 0% and 100% line up
        ' with the ends of the gradient bar rather than sitting just inside them.
        html.AppendLine("        .alt-scale-scrub-bug { position: absolute; left: 0; right: 0; width: 100%; bottom: 0%; height: 10px; margin: 0; padding: 0; box-sizing: border-box; display: none; background: blue; border-radius: 2px; transform: translateY(50%); z-index: 3; pointer-events: none; box-shadow: 0 0 0 1px rgba(255,255,255,0.95), 0 0 4px rgba(0,0,0,0.55); }")
        html.AppendLine("        .alt-scale-ticks { flex: 1; display: flex; flex-direction: column; justify-content: space-between; min-width: 0; font-size: 11px; font-weight: 600; color: #1a1a1a; text-shadow: 0 0 3px #fff, 0 0 6px #fff; line-height: 1.15; }")
        html.AppendLine("        .alt-scale-tick-row { white-space: nowrap; }")
        ' The profile panel starts hidden. setupAltitudeProfile shows it only when the track has
        ' at least two points.
        html.AppendLine("        .alt-profile-panel { flex: 0 0 auto; height: 118px; background: rgba(255,255,255,0.94); border-top: 1px solid #bbb; box-shadow: 0 -2px 8px rgba(0,0,0,0.08); padding: 4px 10px 6px 10px; display: none; z-index: 1002; }")
        html.AppendLine("        .alt-profile-panel .alt-profile-header { font-size: 11px; font-weight: 700; color: #333; margin-bottom: 2px; display: flex; justify-content: space-between; align-items: baseline; }")
        html.AppendLine("        .alt-profile-panel #alt-profile-label-detail { font-weight: 400; color: #555; font-size: 10px; }")
        html.AppendLine("        .alt-profile-panel #alt-profile-canvas { display: block; width: 100%; height: 72px; cursor: crosshair; border-radius: 2px; background: #f8f9fa; }")
        html.AppendLine("        .alt-profile-panel #alt-profile-scrub { width: 100%; height: 18px; margin-top: 2px; cursor: pointer; }")
        html.AppendLine("    </style>")
        html.AppendLine("</head>")
        html.AppendLine("<body>")
        html.AppendLine("    <div class='info-panel'>")
        html.AppendLine("        <p><strong>File:</strong> " & encodedFileName & "</p>")
        html.AppendLine("    </div>")
        html.AppendLine("    <div id='alt-scale' class='alt-scale' aria-hidden='true'>")
        html.AppendLine("        <div class='alt-scale-inner'>")
        html.AppendLine("            <div class='alt-scale-bar-wrap'><div class='alt-scale-bar-stack'><div id='alt-scale-bar' class='alt-scale-bar'></div><div id='alt-scale-scrub-bug' class='alt-scale-scrub-bug' aria-hidden='true'></div></div></div>")
        html.AppendLine("            <div id='alt-scale-ticks' class='alt-scale-ticks'></div>")
        html.AppendLine("        </div>")
        html.AppendLine("    </div>")
        html.AppendLine("    <div id='map-shell'>")
        html.AppendLine("        <div id='map'></div>")
        html.AppendLine("        <div id='alt-profile-panel' class='alt-profile-panel'>")
        html.AppendLine("            <div class='alt-profile-header'><span>Altitude profile</span><span id='alt-profile-label-detail'></span></div>")
        ' These width and height attributes are only initial values. drawAltitudeProfileCanvas
        ' resets the backing size on every draw to match the displayed width and the device pixel
        ' ratio.
        html.AppendLine("            <canvas id='alt-profile-canvas' width='800' height='72'></canvas>")
        ' The slider works in integer steps from 0 to 1000. Dividing by 1000 gives the scrub
        ' position used everywhere else, so 250 means a quarter of the way along the track by
        ' point index.
        html.AppendLine("            <input type='range' id='alt-profile-scrub' min='0' max='1000' value='0' step='1' aria-label='Scrub along track' />")
        html.AppendLine("        </div>")
        html.AppendLine("    </div>")
        html.AppendLine("    <script>")
        html.AppendLine("        // Initialize map")
        ' This view is only a starting point. drawFlightTrack calls fitBounds once it has at least
        ' one point; if the KML has no coordinates, the map stays here.
        html.AppendLine("        var map = L.map('map').setView([0, 0], 10);")
        ' The three settings are written into the script as JavaScript boolean literals at
        ' generation time. Later changes to the settings do not affect a page that is already
        ' loaded.
        html.AppendLine("        var initialUseEsri = " & If(My.Settings.KmlViewerUseEsri, "true", "false") & ";")
        html.AppendLine("        var fullColourTrack = " & If(My.Settings.KmlViewerFullColourTrack, "true", "false") & ";")
        ' Any Altitude setting other than "Feet", compared without regard to case, leaves labels
        ' in metres.
        html.AppendLine("        var altitudeUnitFeet = " & If(String.Equals(My.Settings.Altitude, "Feet", StringComparison.OrdinalIgnoreCase), "true", "false") & ";")
        ' This is the altitude range shown on the colour scale. The scrub marker on the scale
        ' reads it, and it is only meaningful while valid is true.
        html.AppendLine("        var altScaleRange = { min: 0, max: 0, valid: false };")
        html.AppendLine("        var trackLayer = null;")
        html.AppendLine("        var startMarker = null;")
        html.AppendLine("        var endMarker = null;")
        ' This list is shared by the profile canvas, the slider, the map scrub marker and the
        ' scale marker. setupAltitudeProfile replaces it, and hideAltitudeProfile empties it.
        html.AppendLine("        var trackPoints = [];")
        html.AppendLine("        var scrubMarker = null;")
        ' The current scrub position, kept between 0 and 1 and applied as a fraction of the point
        ' index range 0 to n-1.
        html.AppendLine("        var scrubNormalized = 0;")
        ' This flag makes sure the slider, canvas and window listeners are attached only once,
        ' even though drawFlightTrack runs again on each colour toggle.
        html.AppendLine("        var altProfileListenersBound = false;")
        html.AppendLine("        var altProfileDragging = false;")
        html.AppendLine("")
        html.AppendLine("        var streetLayer = L.tileLayer('https://tile.openstreetmap.org/{z}/{x}/{y}.png', {")
        html.AppendLine("            attribution: '&copy; <a href=""https://www.openstreetmap.org/copyright"" target=""_blank"" rel=""noopener"">OpenStreetMap</a> contributors',")
        html.AppendLine("            maxZoom: 19")
        html.AppendLine("        });")
        html.AppendLine("        // Esri World Imagery — public MapServer tiles; attribution required (Esri + imagery contributors).")
        html.AppendLine("        var satelliteLayer = L.tileLayer('https://server.arcgisonline.com/ArcGIS/rest/services/World_Imagery/MapServer/tile/{z}/{y}/{x}', {")
        html.AppendLine("            attribution: 'Tiles &copy; <a href=""https://www.esri.com/"" target=""_blank"" rel=""noopener"">Esri</a> &mdash; Source: Esri, <a href=""https://www.maxar.com/"" target=""_blank"" rel=""noopener"">Maxar</a>, Earthstar Geographics, and the GIS User Community',")
        html.AppendLine("            maxZoom: 19")
        html.AppendLine("        });")
        ' Both tile layers are created up front. Switching only swaps which one is on the map, so
        ' neither layer's tile setup is rebuilt.
        html.AppendLine("        var activeBaseLayer = initialUseEsri ? satelliteLayer : streetLayer;")
        html.AppendLine("        activeBaseLayer.addTo(map);")
        html.AppendLine("")
        ' The outgoing layer is removed before the new one is added, so exactly one basemap is on
        ' the map at a time.
        html.AppendLine("        function switchBasemap(useEsri) {")
        html.AppendLine("            map.removeLayer(activeBaseLayer);")
        html.AppendLine("            activeBaseLayer = useEsri ? satelliteLayer : streetLayer;")
        html.AppendLine("            activeBaseLayer.addTo(map);")
        html.AppendLine("        }")
        ' Posts the current basemap and colour choices to the host through WebView2's
        ' chrome.webview bridge. The choice is read from the active layer rather than from
        ' initialUseEsri. Outside WebView2 the bridge is absent, so the call does nothing, and any
        ' error is swallowed.
        html.AppendLine("        function persistKmlPrefs() {")
        html.AppendLine("            try {")
        html.AppendLine("                var wv = window.chrome && window.chrome.webview;")
        html.AppendLine("                if (wv && typeof wv.postMessage === 'function') {")
        html.AppendLine("                    wv.postMessage({")
        html.AppendLine("                        type: 'kmlViewerPrefs',")
        html.AppendLine("                        useEsri: (activeBaseLayer === satelliteLayer),")
        html.AppendLine("                        fullColour: fullColourTrack")
        html.AppendLine("                    });")
        html.AppendLine("                }")
        html.AppendLine("            } catch (err) { }")
        html.AppendLine("        }")
        ' A single Leaflet control holds two button bars side by side. Each button's label shows
        ' the mode currently in effect, and its tooltip describes the mode a click would switch
        ' to.
        html.AppendLine("        var MapTrackControls = L.Control.extend({")
        html.AppendLine("            options: { position: 'topleft' },")
        html.AppendLine("            onAdd: function() {")
        html.AppendLine("                var wrap = L.DomUtil.create('div', 'leaflet-control map-track-controls');")
        html.AppendLine("                var basemapBar = L.DomUtil.create('div', 'leaflet-bar basemap-toggle-control', wrap);")
        html.AppendLine("                var btnMap = L.DomUtil.create('a', '', basemapBar);")
        html.AppendLine("                btnMap.href = '#';")
        html.AppendLine("                btnMap.setAttribute('role', 'button');")
        html.AppendLine("                btnMap.innerHTML = initialUseEsri ? 'ESRI' : 'OSM';")
        html.AppendLine("                btnMap.title = initialUseEsri ? 'Switch to OpenStreetMap' : 'Switch to Esri World Imagery (satellite)';")
        html.AppendLine("                var colourBar = L.DomUtil.create('div', 'leaflet-bar colour-toggle-control', wrap);")
        html.AppendLine("                var btnCol = L.DomUtil.create('a', '', colourBar);")
        html.AppendLine("                btnCol.href = '#';")
        html.AppendLine("                btnCol.setAttribute('role', 'button');")
        html.AppendLine("                btnCol.innerHTML = fullColourTrack ? 'Full Colour' : 'Single Colour';")
        html.AppendLine("                btnCol.title = fullColourTrack ? 'Switch to single colour track' : 'Switch to full colour track';")
        ' Without this, clicks and double-clicks on the buttons would also reach the map and, for
        ' example, zoom it.
        html.AppendLine("                L.DomEvent.disableClickPropagation(wrap);")
        html.AppendLine("                L.DomEvent.on(btnMap, 'click', function(e) {")
        html.AppendLine("                    L.DomEvent.preventDefault(e);")
        html.AppendLine("                    L.DomEvent.stopPropagation(e);")
        ' The target basemap is whichever one is not active now, so each click toggles between the
        ' two.
        html.AppendLine("                    var goEsri = (activeBaseLayer === streetLayer);")
        html.AppendLine("                    switchBasemap(goEsri);")
        html.AppendLine("                    btnMap.innerHTML = (activeBaseLayer === satelliteLayer) ? 'ESRI' : 'OSM';")
        html.AppendLine("                    btnMap.title = (activeBaseLayer === satelliteLayer) ? 'Switch to OpenStreetMap' : 'Switch to Esri World Imagery (satellite)';")
        html.AppendLine("                    persistKmlPrefs();")
        html.AppendLine("                });")
        html.AppendLine("                L.DomEvent.on(btnCol, 'click', function(e) {")
        html.AppendLine("                    L.DomEvent.preventDefault(e);")
        html.AppendLine("                    L.DomEvent.stopPropagation(e);")
        ' The colour mode is only a page variable. Redrawing rebuilds the track from the KML,
        ' which also resets the scrub position to the start, because setupAltitudeProfile sets it
        ' back to 0.
        html.AppendLine("                    fullColourTrack = !fullColourTrack;")
        html.AppendLine("                    btnCol.innerHTML = fullColourTrack ? 'Full Colour' : 'Single Colour';")
        html.AppendLine("                    btnCol.title = fullColourTrack ? 'Switch to single colour track' : 'Switch to full colour track';")
        html.AppendLine("                    drawFlightTrack();")
        html.AppendLine("                    persistKmlPrefs();")
        html.AppendLine("                });")
        html.AppendLine("                return wrap;")
        html.AppendLine("            }")
        html.AppendLine("        });")
        html.AppendLine("        map.addControl(new MapTrackControls());")
        html.AppendLine("")
        ' Maps an altitude onto a green–yellow–red ramp with yellow at the median. For example,
        ' with min 100, median 200 and max 400: altitude 150 gives u = 0.5 and rgb(128,255,0),
        ' while 300 gives v = 0.5 and rgb(255,128,0). A flat range returns green.
        html.AppendLine("        function altitudeToColor(altMeters, minAlt, medianAlt, maxAlt) {")
        html.AppendLine("            if (maxAlt <= minAlt) { return 'rgb(0,255,0)'; }")
        html.AppendLine("            if (altMeters <= minAlt) { return 'rgb(0,255,0)'; }")
        html.AppendLine("            if (altMeters >= maxAlt) { return 'rgb(255,0,0)'; }")
        html.AppendLine("            var M = medianAlt;")
        ' If the median sits on either end of the range, the midpoint is used instead. Otherwise
        ' the divisor M - minAlt or maxAlt - M would be zero.
        html.AppendLine("            if (M <= minAlt || M >= maxAlt) { M = (minAlt + maxAlt) / 2; }")
        html.AppendLine("            if (altMeters <= M) {")
        html.AppendLine("                var u = (altMeters - minAlt) / (M - minAlt);")
        html.AppendLine("                var r = Math.round(255 * u);")
        html.AppendLine("                return 'rgb(' + r + ',255,0)';")
        html.AppendLine("            }")
        html.AppendLine("            var v = (altMeters - M) / (maxAlt - M);")
        html.AppendLine("            var g = Math.round(255 * (1 - v));")
        html.AppendLine("            return 'rgb(255,' + g + ',0)';")
        html.AppendLine("        }")
        html.AppendLine("")
        ' Altitudes are held in metres throughout. Conversion to feet happens only when a label is
        ' produced.
        html.AppendLine("        function metersToDisplay(m) { return altitudeUnitFeet ? (m * 3.28084) : m; }")
        ' Small ranges get one decimal place so neighbouring ticks stay distinct. The test uses
        ' the range in display units: a 12 m range shows as 39.4 ft, which is under 50, so 1234.56
        ' m prints as 1234.6 m, or with one decimal in feet.
        html.AppendLine("        function formatAltitudeLabel(meters, rangeMeters) {")
        html.AppendLine("            var v = metersToDisplay(meters);")
        html.AppendLine("            var rDisp = (rangeMeters > 0) ? metersToDisplay(rangeMeters) : 0;")
        html.AppendLine("            var suf = altitudeUnitFeet ? ' ft' : ' m';")
        html.AppendLine("            if (rDisp > 0 && rDisp < 50) { return (Math.round(v * 10) / 10) + suf; }")
        html.AppendLine("            return Math.round(v) + suf;")
        html.AppendLine("        }")
        html.AppendLine("")
        ' Hides the scale, clears altScaleRange.valid and hides the scale's scrub marker whenever
        ' there are no altitudes or no points. Otherwise it records the range, paints the gradient
        ' and writes six tick labels.
        html.AppendLine("        function updateAltitudeScale(minAlt, maxAlt, medianAlt, hasAlt, hasPoints) {")
        html.AppendLine("            var box = document.getElementById('alt-scale');")
        html.AppendLine("            var bar = document.getElementById('alt-scale-bar');")
        html.AppendLine("            var ticksEl = document.getElementById('alt-scale-ticks');")
        html.AppendLine("            if (!box || !bar || !ticksEl || !hasAlt || !hasPoints) {")
        html.AppendLine("                altScaleRange.valid = false;")
        html.AppendLine("                var bugH = document.getElementById('alt-scale-scrub-bug');")
        html.AppendLine("                if (bugH) bugH.style.display = 'none';")
        html.AppendLine("                if (box) box.style.display = 'none';")
        html.AppendLine("                return;")
        html.AppendLine("            }")
        html.AppendLine("            var range = maxAlt - minAlt;")
        html.AppendLine("            altScaleRange.min = minAlt; altScaleRange.max = maxAlt; altScaleRange.valid = true;")
        html.AppendLine("            var M = medianAlt;")
        html.AppendLine("            if (M <= minAlt || M >= maxAlt) { M = (minAlt + maxAlt) / 2; }")
        ' This places the yellow stop at the median's share of the bar, matching altitudeToColor.
        ' With min 100, median 200 and max 400, the stop is at about 33.3%.
        html.AppendLine("            var medPct = (range > 0) ? ((M - minAlt) / range) * 100 : 50;")
        html.AppendLine("            bar.style.background = 'linear-gradient(to top, rgb(0,255,0) 0%, rgb(255,255,0) ' + medPct + '%, rgb(255,0,0) 100%)';")
        html.AppendLine("            ticksEl.innerHTML = '';")
        ' Ticks are written from top to bottom, so the loop runs from the maximum down to the
        ' minimum in fifths of the range. A 100–400 range gives 400, 340, 280, 220, 160 and 100.
        html.AppendLine("            for (var ti = 5; ti >= 0; ti--) {")
        html.AppendLine("                var altv = minAlt + (ti / 5) * range;")
        html.AppendLine("                var row = document.createElement('div');")
        html.AppendLine("                row.className = 'alt-scale-tick-row';")
        html.AppendLine("                row.textContent = formatAltitudeLabel(altv, range);")
        html.AppendLine("                ticksEl.appendChild(row);")
        html.AppendLine("            }")
        html.AppendLine("            box.style.display = 'block';")
        html.AppendLine("        }")
        html.AppendLine("")
        ' Only the first Placemark named CyvavoTraceMeta is used, and its description must
        ' be JSON. Returns null if it is absent, has no description, or does not parse.
        html.AppendLine("        function parseTraceMeta(kmlDoc, n) {")
        ' The try block also covers JSON.parse, so a description that is not valid JSON results in
        ' null rather than an error.
        html.AppendLine("            try {")
        html.AppendLine("                var placemarks = kmlDoc.getElementsByTagName('Placemark');")
        ' The loop returns on the first placemark whose trimmed name matches, whether or not
        ' parsing succeeds. Later placemarks with the same name are never read.
        html.AppendLine("                for (var pi = 0; pi < placemarks.length; pi++) {")
        html.AppendLine("                    var nm = placemarks[pi].getElementsByTagName('name');")
        html.AppendLine("                    if (!nm.length || nm[0].textContent.trim() !== 'CyvavoTraceMeta') continue;")
        html.AppendLine("                    var desc = placemarks[pi].getElementsByTagName('description');")
        html.AppendLine("                    if (!desc.length) return null;")
        html.AppendLine("                    return JSON.parse(desc[0].textContent.trim());")
        html.AppendLine("                }")
        html.AppendLine("            } catch (e) { }")
        html.AppendLine("            return null;")
        html.AppendLine("        }")
        html.AppendLine("")
        ' Treats the index as fractional and interpolates linearly between the two surrounding
        ' points. With idx 2.25 the result lies a quarter of the way from point 2 to point 3. The
        ' index is clamped to the ends first, and at the last index i1 clamps to the same point,
        ' so f acts on a zero-length step.
        html.AppendLine("        function latLngFromTrackIndex(idx) {")
        html.AppendLine("            var pts = trackPoints;")
        html.AppendLine("            var n = pts.length;")
        html.AppendLine("            if (n === 0) return null;")
        html.AppendLine("            if (n === 1) return L.latLng(pts[0].lat, pts[0].lng);")
        html.AppendLine("            idx = Math.max(0, Math.min(n - 1, idx));")
        html.AppendLine("            var i0 = Math.floor(idx);")
        html.AppendLine("            var i1 = Math.min(n - 1, i0 + 1);")
        html.AppendLine("            var f = idx - i0;")
        html.AppendLine("            var p0 = pts[i0], p1 = pts[i1];")
        html.AppendLine("            return L.latLng(p0.lat + f * (p1.lat - p0.lat), p0.lng + f * (p1.lng - p0.lng));")
        html.AppendLine("        }")
        html.AppendLine("")
        ' This uses the same fractional interpolation as latLngFromTrackIndex, applied to
        ' altitude. A missing first altitude counts as 0, and a missing second altitude repeats
        ' the first, so the result is a number whenever there are points.
        html.AppendLine("        function altitudeFromTrackIndex(idx) {")
        html.AppendLine("            var pts = trackPoints;")
        html.AppendLine("            var n = pts.length;")
        html.AppendLine("            if (n === 0) return NaN;")
        html.AppendLine("            idx = Math.max(0, Math.min(n - 1, idx));")
        html.AppendLine("            var i0 = Math.floor(idx);")
        html.AppendLine("            var i1 = Math.min(n - 1, i0 + 1);")
        html.AppendLine("            var f = idx - i0;")
        html.AppendLine("            var a0 = pts[i0].alt, a1 = pts[i1].alt;")
        html.AppendLine("            if (isNaN(a0)) a0 = 0;")
        html.AppendLine("            if (isNaN(a1)) a1 = a0;")
        html.AppendLine("            return a0 + f * (a1 - a0);")
        html.AppendLine("        }")
        html.AppendLine("")
        ' Moves the marker on the colour scale to the current altitude's share of the scale range.
        ' For example, range 100–400 with altitude 250 puts it at 50% from the bottom. Values
        ' outside the range are clamped to the ends, and a flat range pins it to the bottom.
        html.AppendLine("        function updateAltScaleScrubBug(currentAltMeters) {")
        html.AppendLine("            var bug = document.getElementById('alt-scale-scrub-bug');")
        html.AppendLine("            if (!bug || !altScaleRange.valid || trackPoints.length < 2) {")
        html.AppendLine("                if (bug) bug.style.display = 'none';")
        html.AppendLine("                return;")
        html.AppendLine("            }")
        html.AppendLine("            var minA = altScaleRange.min, maxA = altScaleRange.max;")
        html.AppendLine("            if (maxA <= minA) { bug.style.display = 'block'; bug.style.bottom = '0%'; return; }")
        html.AppendLine("            var t = (currentAltMeters - minA) / (maxA - minA);")
        html.AppendLine("            t = Math.max(0, Math.min(1, t));")
        html.AppendLine("            bug.style.display = 'block';")
        html.AppendLine("            bug.style.bottom = (t * 100) + '%';")
        html.AppendLine("        }")
        html.AppendLine("")
        ' The map scrub marker is created once and then only moved and shown or hidden through
        ' opacity. drawFlightTrack never removes it, so it outlives redraws. Placing it in the
        ' marker pane keeps it above the track lines.
        html.AppendLine("        function ensureScrubMarker() {")
        html.AppendLine("            if (scrubMarker) return;")
        html.AppendLine("            scrubMarker = L.circleMarker([0, 0], {")
        html.AppendLine("                radius: 6, color: '#ffffff', weight: 2, fillColor: 'blue', fillOpacity: 1, pane: 'markerPane'")
        html.AppendLine("            }).addTo(map);")
        html.AppendLine("            scrubMarker.setStyle({ opacity: 0, fillOpacity: 0 });")
        html.AppendLine("        }")
        html.AppendLine("")
        html.AppendLine("        function setScrubMarkerVisible(show) {")
        html.AppendLine("            if (!scrubMarker) return;")
        html.AppendLine("            scrubMarker.setStyle({ opacity: show ? 1 : 0, fillOpacity: show ? 1 : 0 });")
        html.AppendLine("        }")
        html.AppendLine("")
        ' Redraws the whole profile on each call: it resizes the backing store, draws the altitude
        ' line scaled to this track's own min and max, then draws the blue cursor at
        ' scrubNormalized. It needs at least two points.
        html.AppendLine("        function drawAltitudeProfileCanvas() {")
        html.AppendLine("            var canvas = document.getElementById('alt-profile-canvas');")
        html.AppendLine("            if (!canvas || trackPoints.length < 2) return;")
        html.AppendLine("            var rect = canvas.getBoundingClientRect();")
        html.AppendLine("            var dpr = window.devicePixelRatio || 1;")
        ' The backing store is the displayed width times the device pixel ratio, and at least 200
        ' device pixels. Scaling the context afterwards lets the drawing code work in CSS pixels.
        html.AppendLine("            var cw = Math.max(200, Math.floor(rect.width * dpr));")
        html.AppendLine("            var ch = Math.floor(72 * dpr);")
        html.AppendLine("            canvas.width = cw; canvas.height = ch;")
        html.AppendLine("            var ctx = canvas.getContext('2d');")
        ' Assigning canvas.width already resets the context. The explicit identity transform makes
        ' sure scale(dpr, dpr) is never stacked on a previous scale.
        html.AppendLine("            ctx.setTransform(1, 0, 0, 1, 0, 0);")
        html.AppendLine("            ctx.scale(dpr, dpr);")
        html.AppendLine("            var W = rect.width, H = 72;")
        html.AppendLine("            ctx.clearRect(0, 0, W, H);")
        html.AppendLine("            ctx.fillStyle = '#f0f2f4';")
        html.AppendLine("            ctx.fillRect(0, 0, W, H);")
        html.AppendLine("            var alts = [];")
        html.AppendLine("            for (var ai = 0; ai < trackPoints.length; ai++) {")
        html.AppendLine("                var a = trackPoints[ai].alt;")
        ' Missing altitudes are plotted as 0 here. This can differ from the colour scale, which
        ' leaves them out of its range.
        html.AppendLine("                alts.push(isNaN(a) ? 0 : a);")
        html.AppendLine("            }")
        html.AppendLine("            var minA = Math.min.apply(null, alts), maxA = Math.max.apply(null, alts);")
        ' A flat track would make the vertical divisor zero. Widening the range by 1 draws the
        ' line along the bottom edge instead.
        html.AppendLine("            if (maxA <= minA) { maxA = minA + 1; }")
        html.AppendLine("            var pad = 3;")
        html.AppendLine("            var plotW = W - pad * 2, plotH = H - pad * 2;")
        html.AppendLine("            var n = trackPoints.length;")
        html.AppendLine("            ctx.beginPath();")
        html.AppendLine("            ctx.strokeStyle = '#1565c0';")
        html.AppendLine("            ctx.lineWidth = 1.5;")
        html.AppendLine("            for (var i = 0; i < n; i++) {")
        ' Points are spaced evenly by index, not by distance or time. With 5 points and a 400 px
        ' canvas, plotW is 394, so point 2 sits at x = 3 + 0.5 × 394 = 200.
        html.AppendLine("                var x = pad + (n === 1 ? plotW / 2 : (i / (n - 1)) * plotW);")
        html.AppendLine("                var y = pad + plotH - ((alts[i] - minA) / (maxA - minA)) * plotH;")
        html.AppendLine("                if (i === 0) ctx.moveTo(x, y); else ctx.lineTo(x, y);")
        html.AppendLine("            }")
        html.AppendLine("            ctx.stroke();")
        ' The cursor uses the same index-to-x mapping as the line, so it lines up exactly with the
        ' scrubbed fraction of the point index range.
        html.AppendLine("            var idxF = scrubNormalized * (n - 1);")
        html.AppendLine("            var sx = pad + (n === 1 ? plotW / 2 : (idxF / (n - 1)) * plotW);")
        html.AppendLine("            ctx.strokeStyle = 'blue';")
        html.AppendLine("            ctx.lineWidth = 2;")
        html.AppendLine("            ctx.beginPath();")
        html.AppendLine("            ctx.moveTo(sx, pad); ctx.lineTo(sx, pad + plotH);")
        html.AppendLine("            ctx.stroke();")
        html.AppendLine("        }")
        html.AppendLine("")
        ' The label shows the nearest whole point rather than an interpolated one, so the time
        ' shown always belongs to a real point. Its precision follows the scale's range when that
        ' range is valid.
        html.AppendLine("        function updateScrubDetail(norm) {")
        html.AppendLine("            var detail = document.getElementById('alt-profile-label-detail');")
        html.AppendLine("            if (!detail || trackPoints.length === 0) return;")
        html.AppendLine("            var n = trackPoints.length;")
        html.AppendLine("            var idx = norm * (n - 1);")
        html.AppendLine("            var i0 = Math.round(idx);")
        html.AppendLine("            i0 = Math.max(0, Math.min(n - 1, i0));")
        html.AppendLine("            var p = trackPoints[i0];")
        html.AppendLine("            var rng = altScaleRange.valid ? (altScaleRange.max - altScaleRange.min) : 0;")
        html.AppendLine("            var altStr = isNaN(p.alt) ? '' : formatAltitudeLabel(p.alt, rng);")
        ' String replace with a string argument changes only the first 'T' and the first 'Z' in
        ' the stored time text. Points with no time get no separator or time text.
        html.AppendLine("            var tStr = p.t ? (' · ' + p.t.replace('T', ' ').replace('Z', ' UTC')) : '';")
        html.AppendLine("            detail.textContent = altStr + tStr;")
        html.AppendLine("        }")
        html.AppendLine("")
        ' This is the central scrub update. It clamps and stores the position, then moves the map
        ' marker, redraws the canvas, which reads scrubNormalized, refreshes the label and moves
        ' the scale marker. It stores the position but draws nothing when there are fewer than two
        ' points.
        html.AppendLine("        function applyScrubNormalized(norm) {")
        html.AppendLine("            scrubNormalized = Math.max(0, Math.min(1, norm));")
        html.AppendLine("            var n = trackPoints.length;")
        html.AppendLine("            if (n < 2) return;")
        html.AppendLine("            ensureScrubMarker();")
        html.AppendLine("            var idx = scrubNormalized * (n - 1);")
        html.AppendLine("            var ll = latLngFromTrackIndex(idx);")
        html.AppendLine("            if (ll) { scrubMarker.setLatLng(ll); setScrubMarkerVisible(true); if (scrubMarker.bringToFront) scrubMarker.bringToFront(); }")
        html.AppendLine("            drawAltitudeProfileCanvas();")
        html.AppendLine("            updateScrubDetail(scrubNormalized);")
        html.AppendLine("            updateAltScaleScrubBug(altitudeFromTrackIndex(idx));")
        html.AppendLine("        }")
        html.AppendLine("")
        ' Clearing trackPoints makes the interpolation helpers return null or NaN, and makes the
        ' canvas and scale-marker routines bail out. The map marker is only hidden, not removed.
        html.AppendLine("        function hideAltitudeProfile() {")
        html.AppendLine("            var pp = document.getElementById('alt-profile-panel');")
        html.AppendLine("            if (pp) pp.style.display = 'none';")
        html.AppendLine("            var bug = document.getElementById('alt-scale-scrub-bug');")
        html.AppendLine("            if (bug) bug.style.display = 'none';")
        html.AppendLine("            trackPoints = [];")
        html.AppendLine("            setScrubMarkerVisible(false);")
        html.AppendLine("        }")
        html.AppendLine("")
        ' trackPoints is replaced before the element checks, so the shared list reflects the
        ' latest draw even if the panel is missing.
        html.AppendLine("        function setupAltitudeProfile(pts) {")
        html.AppendLine("            trackPoints = pts;")
        html.AppendLine("            var panel = document.getElementById('alt-profile-panel');")
        html.AppendLine("            var scrub = document.getElementById('alt-profile-scrub');")
        html.AppendLine("            var canvas = document.getElementById('alt-profile-canvas');")
        html.AppendLine("            if (!panel || !scrub || !canvas) return;")
        html.AppendLine("            if (pts.length < 2) { hideAltitudeProfile(); return; }")
        html.AppendLine("            panel.style.display = 'block';")
        ' Each setup starts the slider and the scrub position at the start of the track, which
        ' also places the map marker on the first point.
        html.AppendLine("            scrub.value = 0;")
        html.AppendLine("            scrubNormalized = 0;")
        html.AppendLine("            applyScrubNormalized(0);")
        html.AppendLine("            if (!altProfileListenersBound) {")
        html.AppendLine("                altProfileListenersBound = true;")
        ' The slider's integer value is divided by 1000 to give the scrub position, so slider
        ' value 500 lands halfway along the point index range.
        html.AppendLine("                scrub.addEventListener('input', function() {")
        html.AppendLine("                    applyScrubNormalized(parseInt(scrub.value, 10) / 1000);")
        html.AppendLine("                });")
        ' Map panning is switched off while the slider is pressed, so dragging the thumb does not
        ' also drag the map.
        html.AppendLine("                scrub.addEventListener('mousedown', function() { map.dragging.disable(); });")
        html.AppendLine("                scrub.addEventListener('mouseup', function() { map.dragging.enable(); });")
        html.AppendLine("                scrub.addEventListener('touchstart', function() { map.dragging.disable(); }, { passive: true });")
        html.AppendLine("                scrub.addEventListener('touchend', function() { map.dragging.enable(); });")
        ' A click sets the position from the horizontal offset within the canvas, clamped to 0–1.
        ' It writes the slider value back so the slider and the canvas stay in step.
        html.AppendLine("                canvas.addEventListener('click', function(ev) {")
        html.AppendLine("                    var r = canvas.getBoundingClientRect();")
        html.AppendLine("                    var x = ev.clientX - r.left;")
        html.AppendLine("                    var norm = Math.max(0, Math.min(1, x / r.width));")
        html.AppendLine("                    scrub.value = Math.round(norm * 1000);")
        html.AppendLine("                    applyScrubNormalized(norm);")
        html.AppendLine("                });")
        html.AppendLine("                function canvasNormFromEvent(ev) {")
        html.AppendLine("                    var r = canvas.getBoundingClientRect();")
        ' Mouse events carry clientX directly, while touch events read it from the first active
        ' touch.
        html.AppendLine("                    var x = (ev.clientX !== undefined ? ev.clientX : ev.touches[0].clientX) - r.left;")
        html.AppendLine("                    return Math.max(0, Math.min(1, x / r.width));")
        html.AppendLine("                }")
        html.AppendLine("                canvas.addEventListener('mousedown', function(ev) { altProfileDragging = true; map.dragging.disable(); var n = canvasNormFromEvent(ev); scrub.value = Math.round(n * 1000); applyScrubNormalized(n); ev.preventDefault(); });")
        ' Move and up events are listened for on the window so a drag that starts on the canvas
        ' keeps tracking, and still ends, after the pointer leaves it.
        html.AppendLine("                window.addEventListener('mousemove', function(ev) {")
        html.AppendLine("                    if (!altProfileDragging) return;")
        html.AppendLine("                    var n = canvasNormFromEvent(ev); scrub.value = Math.round(n * 1000); applyScrubNormalized(n);")
        html.AppendLine("                });")
        html.AppendLine("                window.addEventListener('mouseup', function() { if (altProfileDragging) { altProfileDragging = false; map.dragging.enable(); } });")
        ' Touch handling reacts only to a single finger. The listeners are passive, so the page
        ' does not block the browser's own touch handling.
        html.AppendLine("                canvas.addEventListener('touchstart', function(ev) { if (ev.touches.length === 1) { map.dragging.disable(); var n = canvasNormFromEvent(ev); scrub.value = Math.round(n * 1000); applyScrubNormalized(n); } }, { passive: true });")
        html.AppendLine("                canvas.addEventListener('touchmove', function(ev) { if (ev.touches.length === 1) { var n = canvasNormFromEvent(ev); scrub.value = Math.round(n * 1000); applyScrubNormalized(n); } }, { passive: true });")
        html.AppendLine("                canvas.addEventListener('touchend', function() { map.dragging.enable(); });")
        ' Redrawing on resize keeps the backing store matched to the new width. Without it, the
        ' profile would stretch or blur after a window resize.
        html.AppendLine("                window.addEventListener('resize', function() { if (trackPoints.length >= 2) drawAltitudeProfileCanvas(); });")
        html.AppendLine("            } else {")
        ' On later setups the listeners already exist and applyScrubNormalized has just run, so
        ' this draws the new track's profile once more.
        html.AppendLine("                drawAltitudeProfileCanvas();")
        html.AppendLine("            }")
        html.AppendLine("        }")
        html.AppendLine("")
        html.AppendLine("        // Function to draw flight track")
        html.AppendLine("        function drawFlightTrack() {")
        html.AppendLine("            // Remove existing track and markers")
        ' Removing the old track and end markers first lets the colour toggle call this function
        ' again without leaving duplicate layers.
        html.AppendLine("            if (trackLayer) map.removeLayer(trackLayer);")
        html.AppendLine("            if (startMarker) map.removeLayer(startMarker);")
        html.AppendLine("            if (endMarker) map.removeLayer(endMarker);")
        html.AppendLine("")
        html.AppendLine("            // Parse KML content")
        ' The serialised literal is written into the function body, so every redraw re-parses the
        ' same KML text from scratch.
        html.AppendLine("            var kmlContent = " & escapedKml & ";")
        html.AppendLine("            var parser = new DOMParser();")
        html.AppendLine("            var kmlDoc = parser.parseFromString(kmlContent, 'text/xml');")
        html.AppendLine("")
        html.AppendLine("            // Extract coordinates (lng, lat, alt) from KML LineString")
        html.AppendLine("            var points = [];")
        ' Only the first coordinates element in the document is read. Any further lines or
        ' placemarks in the KML are ignored.
        html.AppendLine("            var coordElements = kmlDoc.getElementsByTagName('coordinates');")
        html.AppendLine("            if (coordElements.length > 0) {")
        html.AppendLine("                var coordText = coordElements[0].textContent.trim();")
        ' Each whitespace-separated "lng,lat[,alt]" tuple is one point, whether the tuples stand
        ' on lines or side by side. Tuples without a parseable lat and lng are dropped.
        html.AppendLine("                var lines = coordText.split(/\s+/);")
        html.AppendLine("                for (var i = 0; i < lines.length; i++) {")
        html.AppendLine("                    var line = lines[i].trim();")
        html.AppendLine("                    if (line) {")
        html.AppendLine("                        var parts = line.split(',');")
        html.AppendLine("                        if (parts.length >= 2) {")
        html.AppendLine("                            var lng = parseFloat(parts[0]);")
        html.AppendLine("                            var lat = parseFloat(parts[1]);")
        ' A point without a third value, or with one that does not parse, keeps NaN as its
        ' altitude. Later steps treat NaN as missing.
        html.AppendLine("                            var alt = parts.length >= 3 ? parseFloat(parts[2]) : NaN;")
        html.AppendLine("                            if (!isNaN(lat) && !isNaN(lng)) { points.push({ lat: lat, lng: lng, alt: alt }); }")
        html.AppendLine("                        }")
        html.AppendLine("                    }")
        html.AppendLine("                }")
        html.AppendLine("            }")
        html.AppendLine("")
        ' With no usable points, the scale and profile are hidden and no track layer is made. The
        ' markers removed above stay off the map, and the view is left unchanged.
        html.AppendLine("            if (points.length === 0) {")
        html.AppendLine("                updateAltitudeScale(0, 0, 0, false, false);")
        html.AppendLine("                hideAltitudeProfile();")
        html.AppendLine("                return;")
        html.AppendLine("            }")
        html.AppendLine("")
        html.AppendLine("            var traceMeta = parseTraceMeta(kmlDoc, points.length);")
        ' Times and altitudes from the metadata are applied only when their arrays have exactly as
        ' many entries as the parsed points. A length mismatch leaves the KML values in place.
        html.AppendLine("            if (traceMeta && traceMeta.vertexTimes && traceMeta.vertexTimes.length === points.length) {")
        html.AppendLine("                for (var mxi = 0; mxi < points.length; mxi++) { points[mxi].t = traceMeta.vertexTimes[mxi]; }")
        html.AppendLine("            }")
        html.AppendLine("            if (traceMeta && traceMeta.vertexAlts && traceMeta.vertexAlts.length === points.length) {")
        ' Altitudes from the metadata replace the KML altitudes point by point, so they drive the
        ' colours, the scale and the profile from here on.
        html.AppendLine("                for (var mxj = 0; mxj < points.length; mxj++) { points[mxj].alt = traceMeta.vertexAlts[mxj]; }")
        html.AppendLine("            }")
        html.AppendLine("")
        html.AppendLine("            var bounds = L.latLngBounds([]);")
        html.AppendLine("            for (var b = 0; b < points.length; b++) { bounds.extend([points[b].lat, points[b].lng]); }")
        html.AppendLine("")
        ' Only real altitudes count towards the range and median. A track with none keeps hasAlt
        ' false, which hides the scale and forces the single-colour line.
        html.AppendLine("            var alts = [];")
        html.AppendLine("            for (var j = 0; j < points.length; j++) { if (!isNaN(points[j].alt)) alts.push(points[j].alt); }")
        html.AppendLine("            var minAlt = 0, maxAlt = 0;")
        html.AppendLine("            var hasAlt = alts.length > 0;")
        html.AppendLine("            var medianAlt = 0;")
        html.AppendLine("            if (hasAlt) {")
        html.AppendLine("                minAlt = Math.min.apply(null, alts);")
        html.AppendLine("                maxAlt = Math.max.apply(null, alts);")
        html.AppendLine("                var sorted = alts.slice().sort(function(a, b) { return a - b; });")
        html.AppendLine("                var mid = Math.floor(sorted.length / 2);")
        ' Odd counts take the middle value, while even counts average the two middle values.
        ' Sorted [100, 200, 300, 400] gives mid = 2 and a median of 250; sorted [1, 3, 5] gives 3.
        html.AppendLine("                medianAlt = (sorted.length % 2) ? sorted[mid] : (sorted[mid - 1] + sorted[mid]) / 2;")
        html.AppendLine("            }")
        html.AppendLine("")
        html.AppendLine("            trackLayer = L.layerGroup();")
        ' Full colour needs a toggle that is on, at least two points and at least one altitude.
        ' Otherwise the track falls back to the single blue polyline.
        html.AppendLine("            if (points.length >= 2 && hasAlt && fullColourTrack) {")
        ' This first pass draws a wider black line under every segment. The coloured pass follows
        ' only after every segment's casing is in place, so no casing line covers a neighbouring
        ' coloured segment.
        html.AppendLine("                for (var k = 0; k < points.length - 1; k++) {")
        html.AppendLine("                    var p0 = points[k], p1 = points[k + 1];")
        html.AppendLine("                    L.polyline([[p0.lat, p0.lng], [p1.lat, p1.lng]], {")
        html.AppendLine("                        color: '#000000',")
        html.AppendLine("                        weight: 6,")
        html.AppendLine("                        opacity: 0.72,")
        html.AppendLine("                        lineJoin: 'round',")
        html.AppendLine("                        lineCap: 'round'")
        html.AppendLine("                    }).addTo(trackLayer);")
        html.AppendLine("                }")
        html.AppendLine("                for (var k2 = 0; k2 < points.length - 1; k2++) {")
        html.AppendLine("                    var p0b = points[k2], p1b = points[k2 + 1];")
        ' A missing end altitude counts as the minimum. Each segment is coloured by the mean of
        ' its two ends: ends at 150 and 250 give 200.
        html.AppendLine("                    var a0b = isNaN(p0b.alt) ? minAlt : p0b.alt;")
        html.AppendLine("                    var a1b = isNaN(p1b.alt) ? minAlt : p1b.alt;")
        html.AppendLine("                    var segAlt2 = (a0b + a1b) / 2;")
        html.AppendLine("                    var col = altitudeToColor(segAlt2, minAlt, medianAlt, maxAlt);")
        html.AppendLine("                    L.polyline([[p0b.lat, p0b.lng], [p1b.lat, p1b.lng]], {")
        html.AppendLine("                        color: col,")
        html.AppendLine("                        weight: 4,")
        html.AppendLine("                        opacity: 0.88,")
        html.AppendLine("                        lineJoin: 'round',")
        html.AppendLine("                        lineCap: 'round'")
        html.AppendLine("                    }).addTo(trackLayer);")
        html.AppendLine("                }")
        html.AppendLine("            } else if (points.length >= 2) {")
        html.AppendLine("                var flat = [];")
        html.AppendLine("                for (var f = 0; f < points.length; f++) { flat.push([points[f].lat, points[f].lng]); }")
        html.AppendLine("                L.polyline(flat, { color: '#2266cc', weight: 3, opacity: 0.8 }).addTo(trackLayer);")
        html.AppendLine("            }")
        html.AppendLine("            trackLayer.addTo(map);")
        html.AppendLine("")
        ' The map fits all points, including any single point; for a single point Leaflet handles
        ' the zoom level.
        html.AppendLine("            map.fitBounds(bounds);")
        html.AppendLine("")
        ' The launch and landing markers need at least two points, so a single-point track shows
        ' no markers.
        html.AppendLine("            if (points.length > 1) {")
        html.AppendLine("                startMarker = L.marker([points[0].lat, points[0].lng]).addTo(map).bindPopup('Launch Point');")
        html.AppendLine("                endMarker = L.marker([points[points.length - 1].lat, points[points.length - 1].lng]).addTo(map).bindPopup('Landing Point');")
        html.AppendLine("                startMarker.setIcon(L.divIcon({className: 'custom-div-icon', html: '<div style=""background-color: green; width: 12px; height: 12px; border-radius: 50%; border: 2px solid white;""></div>', iconSize: [12, 12]}));")
        html.AppendLine("                endMarker.setIcon(L.divIcon({className: 'custom-div-icon', html: '<div style=""background-color: red; width: 12px; height: 12px; border-radius: 50%; border: 2px solid white;""></div>', iconSize: [12, 12]}));")
        html.AppendLine("            }")
        ' The scale is updated before the profile is set up. This sets altScaleRange.valid and the
        ' range, which the scale marker and the label precision read during setupAltitudeProfile's
        ' first scrub.
        html.AppendLine("            updateAltitudeScale(minAlt, maxAlt, medianAlt, hasAlt, points.length > 0);")
        html.AppendLine("            setupAltitudeProfile(points);")
        html.AppendLine("        }")
        html.AppendLine("")
        html.AppendLine("        // Initialize and draw flight track")
        ' The first draw happens while the page loads. Later draws come only from the colour
        ' toggle.
        html.AppendLine("        drawFlightTrack();")
        html.AppendLine("    </script>")
        html.AppendLine("</body>")
        html.AppendLine("</html>")

        ' The string is produced in full before returning, so the caller gets one finished HTML
        ' document.
        Return html.ToString()
    End Function

End Class
