Imports System.Text
Imports System.Xml.Linq
Imports System.Runtime.InteropServices

''' <summary>
''' Groups shared functions that build the style sheet, the script and HTML fragments (image tags,
''' file links, reply quotes) for a message view. The image helpers write bundled resources or
''' passed images into TEMP_PATH the first time and reuse those files afterwards, so every fragment
''' points at a file on disk rather than inline data.
''' </summary>
Friend NotInheritable Class HtmlHelper

    ''' <summary>
    ''' Returns the whole style sheet from GetMainCSS. The class names it defines (reply,
    ''' reply_file, plugin_file, bullet, emotion and others) are the ones the HTML builders below
    ''' emit.
    ''' </summary>
    Public Shared Function GetStyles() As String
        Return GetMainCSS()
    End Function
    ''' <summary>
    ''' String.Concat with a single argument returns that string, so this yields the script text
    ''' from GetMainJS unchanged.
    ''' </summary>
    Public Shared Function GetJavascript() As String
        Return String.Concat(GetMainJS())
    End Function
    Private Shared Function GetMainCSS() As String
        ' The CSS sits in an XML literal and is read back through Value, so it needs no quoting or
        ' escaping, but it must stay well-formed XML: a literal less-than sign or ampersand would
        ' need a CDATA section as in GetMainJS. The bullet and emotion rules crop sprite images. A
        ' bullet box is 5px wide, and the read and unread classes shift the image 12px and 6px
        ' left. Each emoticon sits in a 16px box and moves 25px left per column (smile 0,
        ' very_happy -25 … nerd -175), with rows selected by margin-top values from 0 down to
        ' -130px.
        Dim cssElement As XElement = <string>
            body{
            margin-top: 0px;
            overflow-y: auto;
            overflow-x: hidden;
            FONT-FAMILY: Segoe UI;
            font-size:12px;
            word-wrap:break-word;
            }
            p {
            margin:0px;
            padding:0px;
            line-height:20px;
            }
            #greybk {
            background-color:#f7f7f7;
            clear: both;
            width: 100%;
            float: left;
            }
            #whitebk {
            background-color:#fcfcfc;
            clear: both;
            width: 100%;
            float: left;
            }
            .nickname{
            clear:both;color:#A1A1A1;FONT-FAMILY: Segoe UI;font-size:14px;
            float:left;
            width:70%;
            }
            .currentusernickname{
            clear:both;color:#319aff;FONT-FAMILY: Segoe UI;font-size:14px;
            float:left;
            width:70%;
            }
            .msg_time, .msg_timeorange{
            padding:2px 0px 0px 5px;
            clear:right;
            float:right;
            FONT-FAMILY: Segoe UI;
            font-size:12px;
            color:#A1A1A1;
            width:30%;
            text-align:right;
            }
            .msg_timeorange{
            color:#f98c01
            }
            .msg_body{
            color:#000000;FONT-FAMILY: Segoe UI;font-size:14px;
            float:left;
            padding:0px 0px 5px 5px;
            width:90%;
            }
            .msg_leftgc{
            color:#A1A1A1;FONT-FAMILY: Segoe UI;font-size:12px;
            /*float:right;*/
            text-align:right;
            font-weight: bold;
            padding-bottom:5px;
            }
            .msg_signout{
            color:#0072c6;FONT-FAMILY: Segoe UI;font-size:14px;
            float:right;
            font-weight: bold;
            padding-bottom:5px;
            }
            .unreadmsg{
            float:right;padding:5px 6px 0px 0px;width:18px;
            }
            .datefont{
            font-size:17px;
            font-weight:bold;
            color:#686667;
            text-align:center;
            word-wrap:break-word;
            }
            .notify_container{
                float:left;
                clear:both;
                width:100%;
                padding:10px 0px;
            }
            .notify{
                float:left;
                padding:5px 0px 5px 5px;
                background-color:#C7EDFC;
                color:Black;
                width:100%;
            }
            .notify .nickname{
                color:#000000;
            }
            #greybk.notify_container, #whitebk.notify_container{
              padding-top:0px;            
            }
            .monthfont{
            font-size:12px;
            font-weight:bold;
            color:#686667;
            text-align:left;
            word-wrap:break-word;
            }
            .datebox{
            width:  38px; 
            background-color: #e0e0e0; 
            text-align:center;
            text-color:#686667;
            font-family:arial;
            word-wrap:break-word;
            float:right;
            }
            .dashedline{
            margin-top:26px;
            border-top: 1px dashed #d8d8d8;
            background-color:  #FFFFFF;
            height: 1px;
            width:100%;
            }
            .highlighttext{
            background-color: lime;
            font-weight: bold;
            text-color:white;
            }
            .logfromname{
            padding-top:4px;
            padding-bottom:2px;
            vertical-align:middle;
            color:#397dba;
            FONT-FAMILY: Segoe UI;
            font-size:14px;
            clear:both;
            display:box;
            }
            .logfromName img{
            vertical-align:middle;
            }
            .logdateorange{
            color:#ff9104;
            FONT-FAMILY: Segoe UI;
            font-size:11px;
            font-style:italic;
            float:left;
            padding-top:5px;
            clear:both;
            height:25px;
            width:50%;
            }
            img.middle{
            vertical-align:middle;
            }
            img.bottom{
            vertical-align:bottom;
            }
            /*** Bullets ***/
            .bullet{
            float:left;
            position:relative;
            width:5px;
            height:15px;
            margin:0px 0px 0px 15px;
            overflow:hidden;
            clear:both;
            }
            .bullet img{
            vertical-align:middle;
            position:absolute;
            top: 60%;
            left: 0px;
            }
            .bullet img.unread{
            margin-left:-6px;
            }
            .bullet img.non-delivered{
            }
            .bullet img.read{
            margin-left:-12px;
            }
            .sep{
            padding: 0 0 0 0;
            clear:both;
            }
            /*** End Bullets ***/
            /*** Emotions ***/
            .emotion{
            width:16px;
            height:16px;
            overflow:hidden;
            position:relative;
            display: inline;
            float:left;
            }
            .emotion img{
            position:absolute;
            left:-5px;
            top:-5px;
            }
            .e_whistle{
            width:17px;
            height:17px;
            }
            .e_brb{
            width:17px;
            height:17px;
            }
            .e_secret{
            width:19px;
            height:19px;
            }
            /*First Row*/
            .emotion img.smile{
            }
            .emotion img.very_happy{
            margin-left:-25px;
            }
            .emotion img.baring_teeth{
            margin-left:-50px;
            }
            .emotion img.winking{
            margin-left:-75px;
            }
            .emotion img.shocked{
            margin-left:-100px;
            }
            .emotion img.omg{
            margin-left:-125px;
            }
            .emotion img.tonque_out{
            margin-left:-150px;
            }
            .emotion img.nerd{
            margin-left:-175px;
            }
            /*Second Row*/
            .emotion img.angry{
            margin-top:-25px;
            }
            .emotion img.ashamed{
            margin-left:-25px;
            margin-top:-25px;
            }
            .emotion img.i_dont_know{
            margin-left:-50px;
            margin-top:-25px;
            }
            .emotion img.confused{
            margin-left:-75px;
            margin-top:-25px;
            }
            .emotion img.crying{
            margin-left:-100px;
            margin-top:-25px;
            }
            .emotion img.sad{
            margin-left:-125px;
            margin-top:-25px;
            }
            .emotion img.dont_tell_anyone{
            margin-left:-150px;
            margin-top:-25px;
            }
            .emotion img.bye{
            margin-left:-175px;
            margin-top:-25px;
            }
            /*Third Row*/
            .emotion img.thinking{
            margin-top:-51px;
            }
            .emotion img.sorry{
            margin-left:-25px;
            margin-top:-51px;
            }
            .emotion img.sleepy{
            margin-left:-50px;
            margin-top:-51px;
            }
            .emotion img.sick{
            margin-left:-75px;
            margin-top:-51px;
            }
            .emotion img.cool{
            margin-left:-100px;
            margin-top:-51px;
            }
            .emotion img.angel{
            margin-left:-125px;
            margin-top:-51px;
            }
            .emotion img.devil{
            margin-left:-150px;
            margin-top:-51px;
            }
            .emotion img.party{
            margin-left:-175px;
            margin-top:-51px;
            }
            /*Forth Row*/
            .emotion img.whistle{
            margin-top:-78px;
            }
            .emotion img.brb{
            margin-left:-25px;
            margin-top:-78px;
            }
            .emotion img.secret{
            margin-left:-50px;
            margin-top:-78px;
            }
            .emotion img.headache{
            margin-left:-75px;
            margin-top:-78px;
            }
            .emotion img.gift{
            margin-left:-100px;
            margin-top:-78px;
            }
            .emotion img.birthday_cake{
            margin-left:-125px;
            margin-top:-78px;
            }
            .emotion img.heart{
            margin-left:-150px;
            margin-top:-78px;
            }
            .emotion img.broken_heart{
            margin-left:-175px;
            margin-top:-78px;
            }
            /*Fifth Row*/
            .emotion img.star{
            margin-top:-106px;
            }
            .emotion img.clock{
            margin-left:-25px;
            margin-top:-103px;
            }
            .emotion img.coffee{
            margin-left:-50px;
            margin-top:-105px;
            }
            .emotion img.food{
            margin-left:-75px;
            margin-top:-105px;
            }
            .emotion img.money{
            margin-left:-100px;
            margin-top:-105px;
            }
            .emotion img.clapping_hands{
            margin-left:-125px;
            margin-top:-105px;
            }
            .emotion img.fingers_crossed{
            margin-left:-150px;
            margin-top:-105px;
            }
            .emotion img.snail{
            margin-left:-175px;
            margin-top:-105px;
            }
            /*Sixth Row*/
            .emotion img.rose{
            margin-top:-130px;
            }
            .emotion img.wilted_rose{
            margin-left:-25px;
            margin-top:-130px;
            }
            .emotion img.play{
            margin-left:-50px;
            margin-top:-130px;
            }
            .emotion img.idea{
            margin-left:-75px;
            margin-top:-130px;
            }
            .emotion img.beer{
            margin-left:-100px;
            margin-top:-130px;
            }
            .emotion img.phone{
            margin-left:-125px;
            margin-top:-130px;
            }
            .emotion img.thumbs_up{
            margin-left:-150px;
            margin-top:-130px;
            }
            .emotion img.thumbs_down{
            margin-left:-175px;
            margin-top:-130px;
            }
            /*** End Emotions ***/
            #subject{
              border:1px solid #A2E5FF;
              background-color:#C7EDFC;
              padding:5px 10px;
              width:100%;
              clear:both;
              box-sizing: border-box;
            }
            /*** File ***/
            .filename{
              display:inline;
              padding-left:5px;
              font-size:12px;
              vertical-align:top;
              white-space: nowrap;
            }
            .single_inline{
              display:inline;
              zoom:1;
            }
            .file_format{
             display:inline;
             vertical-align:top;
             height:32px; 
             margin-top:-2px;
             float:left;
            }
            .s_file_block_size{
            height: 20px;
            display: inline;
            vertical-align: top;
            }
            /*** End File ***/
            .msg_alertstatus_main{
            width:100%;
            float:left;
            clear:both;
            text-align:center;
            padding:10px 0px;
            }
            .radius_box{
            border-radius: 25px;
            border: 2px solid grey;
            padding:2px 10px 3px 10px;
            display: inline-block;
            }
            .radius_box img{
            vertical-align:text-bottom;
            }
            .msg_alertstatus{
            color:#555555;FONT-FAMILY: Segoe UI;font-size:9pt;
            text-align:center;
            padding:0px 0px 0px 2px;
            word-wrap: break-word;
            }
            .plugin_file {
            max-height: 200px;
            max-width: 200px;
            cursor:pointer;
            vertical-align:top;
            }
            .cancel_file, .accept, .openfile, .downloadfile, .retryfile{
              padding:4px 0px 0px 4px;
              display:inline;
              vertical-align:top;
            }
            .openfile, .downloadfile{
              /*width:40%;*/
              display:none;
              padding:0px 0px 0px 5px;
              font-size:12px;
            }
            .openfile span, .downloadfile span, .retryfile span{
              color:#0078ca;
              cursor:pointer;
              display:inline;
            }
            .openfile .fsep, .downloadfile .fsep, .retryfile .fsep{
              color:Gray;
              font-weight:bold;
              cursor:default;
              padding:0px 5px;
            }
            .small_file, .audio_file{
            float:left;
            display:none;
            padding:3px 0px 0px 0px;
            }
            .small_file{
            cursor:pointer;  
            }
            .small_file img{
            max-height: 200px;
            max-width: 200px;
            }
            .file_link{
            color:blue;
            cursor:pointer;
            }
            .single_inline_block{
            display:inline;
            width:auto;
            height:35px;
            vertical-align:top;
            white-space: nowrap;
            float:left;
            }
            /* Reply Message */
            .reply {
              border-left:3px solid green;
              padding-left:5px;
              margin-top:2px;
              margin-bottom:5px;
              cursor:pointer;
              background-color:#f5f5f5;
              float:left;
              width:100%;
            }
            .reply_name {
              color:green;
              font-size: 14px;
            }
            .reply_message {
              text-overflow: ellipsis;
              width: 100%;
              height:20px;
              white-space: nowrap;
              overflow: hidden;
              text-overflow: ellipsis;
            }
           .reply_file {
            float:left;
            display:none;
            height:40px;
            vertical-align:middle; 
            text-align:center;
            position:absolute;
            /*margin-right: 5px;*/
            left: 10px;
            top: 2px;
            }
            .reply_file img {
              position: absolute;
              margin: auto;
              top: 0;
              left: 0;
              right: 0;
              bottom: 0;
            }
            .reply_container{
              float:left;
              width:100%;
              box-sizing: border-box;
            }
            .reply_container .msg_time {
              font-size: 10px;
              padding-right: 10px;
              padding-top: 3px;
            }
            /* End Reply Message */
            </string>
        ' XElement.Value concatenates all text content of the literal, so the returned string is
        ' the raw style sheet, including its indentation and line breaks.
        Return cssElement.Value
    End Function

    Private Shared Function GetMainJS() As String
        Dim jsElement As XElement = <string>
                  function openinnewtab(url){

                    if (url.indexOf("http://") == -1){
                     if (url.indexOf("https://") == -1){
                        url = "http://" + url;
                    }
                    }
                   // window.open(url);

                  // url= url.replace("https://",""); 
                    window.external.OpenURL(url);

                  }
                  function openurl(url){
                     window.external.OpenURL(url);
                  }
                  function scrolltoelement(id){
                     var ele =document.getElementById(id);
                     //alert(ele + ', ' + id);
                     if(ele){
                        var elementRect = ele.getBoundingClientRect();
                        var absoluteElementTop = elementRect.top + window.pageYOffset;
                        ele.style.backgroundColor='#e5f1fe';
                        setTimeout(function(){ 
                          //ele.style.backgroundColor='';
                          var acolor= ['#EFF7FF','#F2F8FF' ,'#F7FBFF','#F9FCFF',''];
                          accordionbgcolor(ele.id, acolor, 0)
                        }, 2000);
                        if (window.pageXOffset !== undefined){
                          window.scrollTo(0, absoluteElementTop - 30);
                        }else{
                          ele.scrollIntoView();
                        }
                     }
                  }
<![CDATA[
                  function accordionbgcolor(id, acolor, indx){
                    setTimeout(function(){ 
                      var ele = document.getElementById(id);                      
                      if (ele.style.backgroundColor == "white") {
                          return;
                      }
                      ele.style.backgroundColor=acolor[indx];
                      indx+=1;
                      if (indx <acolor.length){
                        accordionbgcolor(id, acolor, indx);
                      }
                    }, 50);
                  }
                function ellipsizetext(classname) {
                  var elements = document.getElementsByClassName(classname);

                  for (i = 0; i < elements.length; i++) {
                    ellipsizetextsingleelement(elements[i]);
                    /*var wordArray = elements[i].innerHTML.split('<br>');
                    while (elements[i].scrollHeight > elements[i].offsetHeight) {
                      wordArray.pop();
                      elements[i].innerHTML = wordArray.join('<br>') + '...';
                    }*/
                  }
                }
                function ellipsizetextlastelement(classname) {
                  var elements = document.getElementsByClassName(classname);
                  if(elements){
                    ellipsizetextsingleelement(elements[elements.length-1]);
                  }
                }
                function ellipsizetextsingleelement(ele) {
                  if(ele){
                    var wordArray = ele.innerHTML.split('<br>');
                    while (ele.scrollHeight > ele.offsetHeight) {
                      wordArray.pop();
                      ele.innerHTML = wordArray.join('<br>') + '...';
                    }
                  }
                }
]]></string>
        ' Value merges the plain text and the CDATA section into one script; the CDATA is what
        ' lets the later functions use '<' and '<br>' without breaking the XML literal.
        ' accordionbgcolor applies one colour every 50 ms, recursing through setTimeout. The four
        ' fade colours plus the final '' (which clears the inline colour) therefore take about 250
        ' ms, and the fade stops early if the element's colour has been set to "white".
        ' ellipsizetextsingleelement splits innerHTML on '<br>'. While the content overflows its
        ' box, it drops the last line and appends '...'. It only has an effect on elements with a
        ' bounded height, such as .reply_message, which is fixed at 20px.
        Return jsElement.Value
    End Function


    ''' <summary>
    ''' Writes the bullets resource to TEMP_PATH only if bullets.png is not already there. It then
    ''' returns an img tag pointing at the plain file path, not a URI. Title and cssclass are
    ''' inserted as given, so with both defaults the tag carries empty class and title attributes.
    ''' The .bullet img.read and .unread CSS classes choose which part of this sprite shows.
    ''' </summary>
    Public Shared Function GetBulletImage(Optional title As String = "", Optional cssclass As String = "") As String
        Dim bulletfile As String = IO.Path.Combine(TEMP_PATH, "bullets.png")
        If Not IO.File.Exists(bulletfile) Then
            My.Resources.bullets.Save(bulletfile)
        End If

        Return String.Format("<img src='{0}' class='{1}' title='{2}' />", bulletfile, cssclass, title)
    End Function

    ''' <summary>
    ''' Starts from the generic online icon, extracted once to online.png. It switches to the user's
    ''' photo when PHOTO_PATH holds "&lt;photokey&gt;.jpg". The 38x38 copy in PHOTO_SMALL_PATH is
    ''' made only if it does not exist yet, so a replaced source photo keeps showing the old small
    ''' copy until that file is removed.
    ''' </summary>
    Public Shared Function GetUserImage(photokey As String, Optional cssclass As String = "") As String
        Dim bulletfile As String = IO.Path.Combine(TEMP_PATH, "online.png")
        Dim iconpath As String = String.Empty
        If Not IO.File.Exists(bulletfile) Then
            My.Resources.Male_online.Save(bulletfile)
        End If
        Dim photoFullPath As String = IO.Path.Combine(PHOTO_PATH, String.Format("{0}.jpg", photokey))
        If IO.File.Exists(photoFullPath) Then
            Dim chatphotofullpath As String = IO.Path.Combine(PHOTO_SMALL_PATH, String.Format("{0}.jpg", photokey))
            If Not IO.File.Exists(chatphotofullpath) Then
                ImageHandler.Resize(photoFullPath, 38, 38, chatphotofullpath)
            End If
            bulletfile = chatphotofullpath
        End If
        Return String.Format("<img src='{0}' class='{1}' />", bulletfile, cssclass)
    End Function


    ''' <summary>
    ''' Caches the image under fileName in TEMP_PATH. If a file with that name already exists, the
    ''' passed image is not saved, so two different images given the same name both render as the
    ''' first one written. The tag is built by the path overload below, with no width or height
    ''' attributes.
    ''' </summary>
    Public Shared Function EmbedImageToHtmlImage(img As System.Drawing.Image, fileName As String, Optional title As String = "", Optional cssclass As String = "")
        Dim bulletfile As String = IO.Path.Combine(TEMP_PATH, fileName)
        If Not IO.File.Exists(bulletfile) Then
            img.Save(bulletfile)
        End If
        Return EmbedImageToHtmlImage(bulletfile, title, cssclass)
    End Function

    ''' <summary>
    ''' Width and height attributes are added only for values above zero, and they are unquoted. For
    ''' example, width 50 and height 0 with empty title and class give "&lt;img src='p' class=''
    ''' title='' width=50 /&gt;".
    ''' </summary>
    Public Shared Function EmbedImageToHtmlImage(fileFullPath As String, Optional title As String = "", Optional cssclass As String = "", Optional width As Int16 = 0, Optional height As Int16 = 0)
        Dim w As String = String.Empty
        Dim h As String = String.Empty
        If width > 0 Then
            w = String.Format("width={0}", width)
        End If
        If height > 0 Then
            h = String.Format("height={0}", height)
        End If
        Return String.Format("<img src='{0}' class='{1}' title='{2}' {3} {4}/>", fileFullPath, cssclass, title, w, h)
    End Function

    Public Shared Function EmbedImageToSourcePath(img As System.Drawing.Image, fileName As String) As String
        Dim uriPath As String
        Try
            Dim encodedFile As String = IO.Path.Combine(TEMP_PATH, fileName)
            If Not IO.File.Exists(encodedFile) Then
                img.Save(encodedFile)
            End If
            Dim uri As New Uri(encodedFile)
            uriPath = uri.AbsoluteUri
        Catch ex As Exception
            uriPath = ""
        End Try
        Return uriPath
    End Function

    ''' <summary>
    ''' Extracts the miss_call resource once and returns its file URI. There is no Try here, so a
    ''' failed save or an unparsable path raises to the caller rather than giving an empty string as
    ''' EmbedImageToSourcePath does.
    ''' </summary>
    Public Shared Function GetMissedCallImage() As String
        Dim bulletfile As String = IO.Path.Combine(TEMP_PATH, "miss_call.png")
        If Not IO.File.Exists(bulletfile) Then
            My.Resources.miss_call.Save(bulletfile)
        End If
        Dim uri As New Uri(bulletfile)

        Return uri.AbsoluteUri
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetMissedCallImage, but the voice_chat1 resource is stored under
    ''' the name voice_call.png.
    ''' </summary>
    Public Shared Function GetNormalCallImage() As String
        Dim bulletfile As String = IO.Path.Combine(TEMP_PATH, "voice_call.png")
        If Not IO.File.Exists(bulletfile) Then
            My.Resources.voice_chat1.Save(bulletfile)
        End If
        Dim uri As New Uri(bulletfile)

        Return uri.AbsoluteUri
    End Function

#Region "File Support"


    ''' <summary>
    ''' Builds the HTML for a shared file. Images show as a clickable thumbnail of the file itself;
    ''' other types show an extension icon followed by the file name. On an exception the error is
    ''' logged and img still holds the unchanged url, which is then returned as the fragment.
    ''' </summary>
    Public Shared Function GetPluginFileHTML(url As String)
        Dim img As String = url
        Try
            ' The display name comes from the last path segment, minus its extension, passed
            ' through Func.Base64String. If that result contains dashes, the part before the first
            ' dash is dropped: "abc-my-report.pdf" becomes "my-report.pdf", while a name with no
            ' dash is kept whole.
            Dim urlParts As String() = url.Split("/")
            Dim filename As String = Func.Base64String(IO.Path.GetFileNameWithoutExtension(urlParts(urlParts.Length - 1)))
            Dim nameParts As String() = filename.Split("-")
            If nameParts.Length > 1 Then
                filename = String.Join("-", nameParts, 1, nameParts.Length - 1)
            End If
            Dim isImage As Boolean = ImageHandler.IsValidImageExtension(filename)
            Dim fileUrl As String = url
            If Not fileUrl.ToLower.StartsWith("http:") AndAlso Not fileUrl.ToLower.StartsWith("https:") Then
                fileUrl = String.Format("http:{0}", fileUrl)
            End If
            If (isImage) Then
                ' The src is HTML-encoded. The click target goes through
                ' StringHelper.ToScriptString because it sits inside a double-quoted JavaScript
                ' string within a single-quoted attribute.
                img = String.Format("<img class='plugin_file' src='{0}' onclick='javascript:openinnewtab(""{1}"")' />", System.Net.WebUtility.HtmlEncode(fileUrl), StringHelper.ToScriptString(url))
            Else
                Dim imgsrc As String = ImageHandler.GetExtensionImgString(filename)
                ' Non-image files get the icon from ImageHandler.GetExtensionImgString, followed
                ' by the HTML-encoded display name after the tag.
                img = String.Format("<img class='plugin_file' src='{0}' onclick='javascript:openinnewtab(""{1}"")' /> {2}", imgsrc, StringHelper.ToScriptString(url), System.Net.WebUtility.HtmlEncode(filename))
            End If
        Catch ex As Exception
            Func.AppendFile("GetPluginFileHTML", ex)
        End Try
        Return img
    End Function
#End Region

#Region "Reply Message"
    ''' <summary>
    ''' Renders a quoted parent message as a clickable block with id r_&lt;parentMessageId&gt;.
    ''' Clicking it calls scrolltoelement on c_&lt;parentMessageId&gt;, so the jump only happens if
    ''' an element with that id exists on the page. When filePath is set, the quoted text is
    ''' replaced by the file name and a thumbnail or extension icon is placed on the left. On any
    ''' exception the error is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetReplyMessage(parentMessageId As String, displayName As String, message As String, messageTime As Date, _
                                           Optional filePath As String = "", _
                                           Optional imageWidth As Long? = 0, _
                                           Optional imageHeight As Long? = 0, _
                                           Optional isGroupChat As Boolean? = False, _
        Optional color As String = "", Optional bgColor As String = "")
        Try
            Dim sb As New StringBuilder
            ' Sets a 40x40 default box. For images, filewidth and fileheight are handed to
            ' ImageHandler.GetAvgSize; a file missing from disk sets the width to 32.
            Dim filewidth As Integer = 40
            Dim fileheight As Integer = 40
            Dim backgroundcolor As String

            ' When bgColor is empty, backgroundcolor stays Nothing and AppendFormat renders it as
            ' an empty string, so the div gets no style attribute.
            If Not String.IsNullOrEmpty(bgColor) Then
                backgroundcolor = String.Format("style='background-color:{0}'", bgColor)
            End If

            sb.AppendFormat("<div id='r_{0}' class='reply' {1} onclick='javascript:scrolltoelement(""c_{0}"")'>", parentMessageId, backgroundcolor)
            Dim dateStr As String
            If Not String.IsNullOrEmpty(filePath) Then
                message = IO.Path.GetFileName(filePath)
                Dim isImage As Boolean = ImageHandler.IsValidImageExtension(filePath)
                Dim imgsrc As String
                ' Nothing for either dimension is treated as 0. That routes images to the
                ' GetAvgSize overload taking the file path; the given sizes are used only when
                ' both are positive.
                If Not imageWidth.HasValue Then
                    imageWidth = 0
                End If
                If Not imageHeight.HasValue Then
                    imageHeight = 0
                End If
                If isImage Then
                    If imageWidth > 0 AndAlso imageHeight > 0 Then
                        ImageHandler.GetAvgSize(CInt(imageWidth), CInt(imageHeight), filewidth, fileheight)
                    Else
                        ImageHandler.GetAvgSize(filePath, filewidth, fileheight)
                    End If
                End If

                ' The extension icon is computed even for images, because it is the fallback when
                ' the file is not on disk.
                imgsrc = ImageHandler.GetExtensionImgString(filePath)
                ' A missing file shows only the extension icon, even for an image extension, and
                ' fileheight then goes unused.
                If Not IO.File.Exists(filePath) Then
                    filewidth = 32
                    isImage = False
                End If
                sb.AppendFormat("<div class='reply_file' style='display:inline;width:{0}px;'>", filewidth)
                If isImage Then
                    sb.AppendFormat("<img src='{0}' width='{1}' height='{2}' />", System.Net.WebUtility.HtmlEncode(filePath), filewidth, fileheight)
                Else
                    sb.AppendFormat("<img src='{0}' />", imgsrc)
                End If
                sb.Append("</div>")

            End If
            ' Outside group chat the colour is always #319aff, the same blue as
            ' .currentusernickname, overriding any colour passed in. In group chat the given
            ' colour is used, and an empty one leaves the name in the .reply_name default of
            ' green.
            If Not isGroupChat.HasValue Then
                isGroupChat = False
            End If
            If Not isGroupChat Then
                color = "#319aff"
            End If
            ' Turns the colour value into a style attribute, e.g. "#319aff" becomes
            ' style='color:#319aff'.
            If Not String.IsNullOrEmpty(color) Then
                color = String.Format("style='color:{0}'", color)
            End If
            ' Compares calendar days, not elapsed hours. A message sent at 23:50 and viewed at
            ' 00:10 shows "Yesterday"; today's messages show only the short time. Anything older,
            ' or dated in the future (a negative difference), falls to Case Else and shows the
            ' date converted to text.
            Select Case DateDiff(DateInterval.Day, messageTime.Date, Now.Date)
                Case 0
                    dateStr = messageTime.ToShortTimeString
                Case 1
                    dateStr = "Yesterday"
                Case Else
                    dateStr = messageTime.Date
            End Select
            ' Shifts the name and text right past the file box. With the default 40px width the
            ' padding is 44px, and with a missing file it is 36px; without a file the style value
            ' is empty.
            sb.AppendFormat("<div class='reply_container' style='{0}'>", _
                            IIf(Not String.IsNullOrEmpty(filePath), String.Format("padding-left:{0}px", filewidth + 4), ""))
            sb.AppendFormat("<span class='reply_name' {1}>{0}</span><span class='msg_time'>{2}</span><br />", System.Net.WebUtility.HtmlEncode(displayName), color, dateStr)
            ' Only CR+LF pairs become <br>. Because .reply_message is a single 20px line with
            ' nowrap and ellipsis, any further lines are clipped.
            sb.AppendFormat("<div class='reply_message'>{0}</div>", System.Net.WebUtility.HtmlEncode(message).Replace(vbNewLine, "<br>"))
            sb.Append("</div>")
            ' The trailing .sep div clears the floats of the reply block, so following content
            ' starts below it.
            sb.Append("</div><div class='sep'></div>")

            Return sb.ToString
        Catch ex As Exception
            Func.AppendFile("GetReplyMessage:", ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Parses msg into jMessage; because it is ByRef, the caller receives the parsed object. When
    ''' replyId is set, it appends one reply block per UsersMessages entry, all pointing at the same
    ''' replyId, and a userId of 0 marks the conversation as a group chat. With an empty replyId the
    ''' result is an empty string even though jMessage is filled.
    ''' </summary>
    Public Shared Function GetReplyMessage(ByRef jMessage As JsonMessage, msg As String, _
                                           userId As Long, _
                                           groupChatKey As String, _
                                           replyId As String, _
                                           Optional hashColor As Hashtable = Nothing, Optional bgColor As String = "")
        Try
            Dim result As String = String.Empty
            Dim imageh As String = String.Empty
            Try
                jMessage = JsonToObject(Of JsonMessage)(msg.ToString)
                If Not String.IsNullOrEmpty(replyId) Then
                    Dim isgroupchat As Boolean
                    If userId = 0 Then
                        isgroupchat = True
                    End If
                    For Each umsgs As JsonMessageDetails In jMessage.UsersMessages
                        ' No file path or image size is passed. imageh, which is always empty
                        ' here, fills the color slot, so group-chat names keep the default
                        ' .reply_name colour while one-to-one names get #319aff.
                        result &= GetReplyMessage(replyId, umsgs.Displayname, umsgs.Message, umsgs.Date, , , , isgroupchat, imageh, bgColor)
                    Next
                End If
            Catch ex As Exception
                ' If anything in the inner block throws, such as the parse or a missing
                ' UsersMessages list, the original msg text is returned as-is.
                result = msg
            End Try
            Return result
        Catch ex As Exception
            Func.AppendFile("GetReplyMessage:", ex.Message)
        End Try
    End Function
#End Region

End Class


''' <summary>
''' Wraps the shell's SHGetFileInfo to get icons without reading the file system: both methods set
''' SHGFI_USEFILEATTRIBUTES, so only the name's extension or the directory attribute decides the
''' icon. Each call clones the shell icon into a managed Icon and destroys the native handle before
''' returning.
''' </summary>
Public Class IconHelper
    ''' <summary>
    ''' The numeric values are never sent to the shell. The methods only compare against Small, so
    ''' any other value yields a large icon.
    ''' </summary>
    Public Enum IconSize
        Large = 0
        Small = 1
    End Enum
    ''' <summary>
    ''' Only Open is tested, so any other value gets the closed-folder icon.
    ''' </summary>
    Public Enum FolderType
        Open = 0
        Closed = 1
    End Enum
    ''' <summary>
    ''' The name does not have to exist; "x.pdf" returns the icon registered for .pdf. The flags are
    ''' added rather than Or-ed, which gives the same result because each constant is a distinct
    ''' bit: a small icon with link overlay gives &amp;H100 + &amp;H10 + &amp;H8000 + 1 =
    ''' &amp;H8111.
    ''' </summary>
    Public Shared Function GetFileIcon(ByVal name As String, ByVal size As IconSize, ByVal linkOverlay As Boolean) As Icon
        Dim shfi As New CustomShell32.SHFILEINFO()
        ' SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES
        Dim flags As UInt32 = &H100UI Or &H10UI

        ' SHGFI_LINKOVERLAY
        If linkOverlay = True Then flags += &H8000UI

        If IconSize.Small = size Then
            ' SHGFI_SMALLICON
            flags += 1UI
        Else
            ' SHGFI_LARGEICON
            flags += 0UI
        End If

        ' FILE_ATTRIBUTE_NORMAL
        CustomShell32.SHGetFileInfo(name, 128UI, shfi, CType(Marshal.SizeOf(shfi), UInteger), flags)
        '
        ' Copy (clone) the returned icon to a new object, thus allowing us to clean-up properly
        '
        Dim fileIcon As Icon = CType(Icon.FromHandle(shfi.hIcon).Clone(), Icon)
        CustomUser32.DestroyIcon(shfi.hIcon)
        ' Cleanup
        Return fileIcon
    End Function
    '/// <summary>
    '/// Used to access system folder icons.
    '/// </summary>
    '/// <param name="size">Specify large or small icons.</param>
    '/// <param name="folderType">Specify open or closed 
    '/// FolderType.</param>
    '/// <returns>System.Drawing.Icon</returns>
    Public Shared Function GetFolderIcon(ByVal size As IconSize, ByVal folderType__1 As FolderType) As Icon
        ' SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES
        Dim flags As UInt32 = &H100UI Or &H10UI

        ' Open adds SHGFI_OPENICON, so an open small folder request ends up as &H100 + &H10 + 2 +
        ' 1 = &H113.
        If FolderType.Open = folderType__1 Then
            ' SHGFI_OPENICON
            flags += 2UI
        End If

        If IconSize.Small = size Then
            ' SHGFI_SMALLICON
            flags += 1UI
        Else
            ' SHGFI_LARGEICON
            flags += 0UI
        End If


        ' Get the folder icon (FILE_ATTRIBUTE_DIRECTORY)
        Dim shfi As New CustomShell32.SHFILEINFO()
        ' A Nothing path with attribute 16 and SHGFI_USEFILEATTRIBUTES asks for the generic folder
        ' icon rather than any particular folder's own icon.
        CustomShell32.SHGetFileInfo(Nothing, 16UI, shfi, CType(Marshal.SizeOf(shfi), UInteger), flags)

        Icon.FromHandle(shfi.hIcon)
        ' Load the icon from an HICON handle
        ' Now clone the icon, so that it can be successfully stored in an ImageList
        Dim folderIcon As Icon = CType(Icon.FromHandle(shfi.hIcon).Clone(), Icon)

        ' After this, only the clone is valid; any Icon created directly from shfi.hIcon must not
        ' be used once the handle is destroyed.
        CustomUser32.DestroyIcon(shfi.hIcon)
        ' Cleanup
        Return folderIcon
    End Function
End Class
