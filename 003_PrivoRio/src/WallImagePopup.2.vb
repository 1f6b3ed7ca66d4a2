' Shows one or more images in a borderless popup by writing a generated page into a WebBrowser,
' injecting a stylesheet and a script, and calling that script to build the image and its arrows.
' On load the document must be written first, because the stylesheet step uses the DOM document
' captured there. Right-clicking the page records the clicked element and shows a menu; copy and
' save read that element's image address, download it to a temporary file and load it from disk.
' _activeElement is the state that links the mouse handler to the menu actions.
Imports System.Xml.Linq
Imports mshtml
Imports System.Security.AccessControl

Imports System.Net.Sockets
Imports System.Globalization
Imports System.Drawing.Imaging
Imports OM.Common

Public Class WallImagePopup

    ''' <summary>
    ''' Element under the last right-click; cleared on every mouse-down so a left click leaves copy
    ''' and save with nothing to act on.
    ''' </summary>
    Dim _activeElement As IHTMLElement
    Dim _htmlDocument As IHTMLDocument2

    ''' <summary>
    ''' Order matters: AssignStyleSheet reads _htmlDocument, which BrowserControlDocumentWrite sets.
    ''' </summary>
    Private Sub WallImagePopup_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        BrowserControlDocumentWrite()
        AssignStyleSheet(webImage)
        AddHandlers()
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Dim data As String
        Try
            ' The page is written only when the browser has no document yet; the DOM document is
            ' captured either way.
            If webImage.Document Is Nothing Then
                data = GetBrowserDocumentText()
                webImage.Navigate("about:blank")
                webImage.Document.OpenNew(True)
                webImage.Document.Write(data)
            End If
            _htmlDocument = TryCast(webImage.Document.DomDocument, IHTMLDocument2)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' images is a comma-separated address list that the page script splits; imgIndx is the
    ''' starting position, and the script wraps an index that steps past either end.
    ''' </summary>
    Public Sub AssignImage(images As String, imgIndx As Int16)
        Try
            webImage.Document.InvokeScript("imagePopupScript", New String() {images, imgIndx})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub WallImagePopup_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            ' Handlers are removed before the browser is disposed, so no DOM event reaches a
            ' disposed control.
            RemoveHandlers()
            webImage.Dispose(True)
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AssignStyleSheet(wBrowser As WebBrowser)
        Dim strStyle As String
        Dim scriptEl As HtmlElement
        Dim parentEl As HtmlElement
        Dim cssStylesheet As Object

        Try
            Dim wBrowserName = wBrowser.Name
            strStyle = GetStyle()
            ' An empty stylesheet is created in the page and its whole text set at once from
            ' GetStyle.
            cssStylesheet = CType(_htmlDocument.createStyleSheet("", 0), IHTMLStyleSheet2)
            cssStylesheet.cssText = strStyle

            ' The script goes into the first head element, so the page from
            ' BrowserControlDocumentWrite needs one.
            parentEl = wBrowser.Document.GetElementsByTagName("head")(0)
            scriptEl = wBrowser.Document.CreateElement("script")
            Dim element As IHTMLScriptElement = CType(scriptEl.DomElement, IHTMLScriptElement)
            element.text = GetJS()
            parentEl.AppendChild(scriptEl)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetStyle() As String
        ' The XElement only holds the CSS text; Value returns that text with no tags around it.
        Dim style = New XElement(XName.Get("style", ""))
        style.Add("
* {
-webkit-touch-callout: none;
-webkit-user-select: none;
-khtml-user-select: none;
-moz-user-select: none;
-ms-user-select: none;
user-select: none;
}
body{
overflow:hidden;
}
.prev, .next {
height: 45px;
*height: 55px;
position: absolute;
text-align: center;
top: 48%;
font-size: 100px;
line-height: 22px;
cursor: pointer;
border-radius: 50%;
width: 45px;
/*background: rgba(0,0,0,0.3);*/
color: #999999;
padding: 8px;
/*display:none;
*display:;*/
opacity: 0.4;
filter: alpha(opacity=40); /* For IE8 and earlier */
z-index:1000;
}
body:hover .prev, body:hover .next{
display:block;
}
.prev {
left: 0;
}
.next {
right: 0;
}
img {
max-width: 100%;
max-height: 100%;
position:absolute;
left:50%;
top:50%;
-ms-transform: translate(-50%, -50%); /* IE 9 */
-webkit-transform: translate(-50%, -50%); /* Safari */
transform: translate(-50%, -50%);
}
div {
width:100%;
height:100%;
display: block;
background-position: center center;
background-repeat: no-repeat;
background-size:cover;
}
")
        Return style.Value
    End Function

    Private Function GetJS() As String
        ' The script is held as CDATA so its quotes and angle brackets stay literal; Value returns
        ' just the script. In it, arrows are built only for more than one image, and the index
        ' wraps: with three images, next from 2 gives 3 and becomes 0, and prev from 0 gives -1
        ' and becomes 2.
        Dim htmlVariable = New XElement(XName.Get("html", ""))
        htmlVariable.Add(New XCData("
var img;
var imagePopupScript = function (images, imgIndex) {
var imgArray = images.split("","");
var totImages = imgArray.length;
if (!imgArray || !imgArray.length) {
  return false;
}
imgIndex = imgIndex || 0;
img = document.createElement('img');
//img = document.createElement('div');
var assignImage = function () {
  if (imgIndex < 0) {
    imgIndex = imgArray.length - 1;
  }
  if (imgIndex == imgArray.length) {
    imgIndex = 0;
  }
  img.setAttribute('src', imgArray[imgIndex]);
  //img.style.backgroundImage = ""url('"" + imgArray[imgIndex] + ""')"";
};
if (totImages > 1){
  var prevFn = function () {
    imgIndex--; assignImage();
  };
  var nextFn = function () {
    imgIndex++; assignImage();
  };
  var prev = document.createElement('span');
  prev.innerHTML = '&#8249;';
  prev.className = 'prev';
  if (prev.addEventListener) {
    prev.addEventListener('click', prevFn);
  } else if (prev.attachEvent) {
    prev.attachEvent('onclick', prevFn);
  } else if (prev.onclick) {
    next.onclick = prevFn
  }
  var next = document.createElement('span');
  next.className = 'next';
  next.innerHTML = '&#8250;';
  if (next.addEventListener) {
    next.addEventListener('click', nextFn);
  } else if (next.attachEvent) {
    next.attachEvent('onclick', nextFn);
  } else if (next.onclick) {
    next.onclick = nextFn
  }
}
assignImage();
//      document.documentElement.appendChild(document.createElement('body'));
if (totImages > 1) { document.body.appendChild(prev); }
      
document.body.appendChild(img);
if (totImages > 1) { document.body.appendChild(next); }
};
//var resetSize = function () {
//  console.log('reseize' + window.innerWidth);
//  img.style.width = (window.innerWidth-50 ) + 'px';
//  img.style.height = (window.innerHeight-50) + 'px';
//}
//window.onload = resetSize;
//window.onresize = resetSize;
                           "))
        Return htmlVariable.Value
    End Function

#Region "Context Menu for image"

    ''' <summary>
    ''' Receives a DOM event object; button 2 is the right button, and the menu opens at the event's
    ''' client coordinates inside the browser.
    ''' </summary>
    Private Sub WebBrowser_MouseDown(ByVal pEvtObj As IHTMLEventObj)
        Console.WriteLine("WebBrowser_MouseDown")
        Try
            _activeElement = Nothing
            If (pEvtObj.button = 2) Then
                _activeElement = pEvtObj.srcElement
                mnuImage.Show(webImage, New Point(pEvtObj.clientX, pEvtObj.clientY))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCopyImage_Click(sender As System.Object, e As System.EventArgs) Handles mnuCopyImage.Click
        Dim srcPath As String
        Try
            srcPath = GetImageSrc()
            If String.IsNullOrEmpty(srcPath) Then Exit Sub
            Dim download As String = DownloadImage(srcPath)
            If String.IsNullOrEmpty(download) Then Exit Sub
            ' The image is read from the downloaded file, not from the browser.
            Clipboard.SetImage(ImageFromFile(download, False, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSaveImage_Click(sender As System.Object, e As System.EventArgs) Handles mnuSaveImage.Click
        Dim srcPath As String
        Try
            srcPath = GetImageSrc()
            If String.IsNullOrEmpty(srcPath) Then Exit Sub
            Dim download As String = DownloadImage(srcPath)
            If String.IsNullOrEmpty(download) Then Exit Sub
            ' The image is always written as PNG, whatever the source format.
            saveImageDialog.Filter = "PNG Files|*.png"
            saveImageDialog.FilterIndex = 2
            saveImageDialog.DefaultExt = "png"
            saveImageDialog.RestoreDirectory = True
            If saveImageDialog.ShowDialog() = DialogResult.OK Then
                Using img = ImageFromFile(download, False, False)
                    img.Save(saveImageDialog.FileName, ImageFormat.Png)
                End Using
                ' The temporary download is removed only after the user confirms and the save
                ' runs.
                DeleteFile(download)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An img element yields its src attribute; a div yields the background image address taken
    ''' from its markup; any other tag gives an empty string. If an exception is logged, the
    ''' function returns Nothing, which callers reject with IsNullOrEmpty just like an empty string.
    ''' </summary>
    Private Function GetImageSrc() As String
        Dim srcPath As String = String.Empty
        Dim tagName As String
        Try
            If _activeElement IsNot Nothing Then
                tagName = _activeElement.tagName.ToLower()
                Select Case tagName
                    Case "img"
                        srcPath = _activeElement.getAttribute("src", 0)
                    Case "div"
                        srcPath = RegexHelper.GetBackgroundImageUrl(_activeElement.outerHTML)
                End Select
            End If
            Return srcPath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the local file path, or Nothing after a logged failure, which both menu handlers
    ''' check before going on. For a source ending in pic.jpg?x=1, the file is pic_ followed by the
    ''' fourteen-digit time stamp and .jpg.
    ''' </summary>
    Private Function DownloadImage(srcPath As String) As String
        Dim strFolderPath As String
        Dim strFilePath As String
        Try
            ' The shared security-protocol setting is applied before WebClient opens the
            ' connection.
            OM.Common.Modcommon.SetSecurityProtocol()
            strFolderPath = IO.Path.Combine(TEMP_PATH, "Received Files")
            ' The name is the source file name (its query left out) plus a time stamp down to the
            ' second, then the original extension. Downloads in the same second get the same name,
            ' so any existing file is deleted first.
            strFilePath = IO.Path.Combine(strFolderPath, String.Format("{0}_{1}{2}", IO.Path.GetFileNameWithoutExtension(srcPath.Split("?"c)(0)), Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture), IO.Path.GetExtension(srcPath.Split("?"c)(0))))

            DeleteFile(strFilePath)
            Using client = New System.Net.WebClient()
                client.DownloadFile(srcPath, strFilePath)
            End Using
            Return strFilePath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region


End Class
