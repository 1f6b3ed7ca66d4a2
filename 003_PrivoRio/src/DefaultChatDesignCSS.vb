Imports System.Xml.Linq

''' <summary>
''' Style sheets for the chat view, built by shared functions that keep no state, so each call
''' assembles its text afresh. Several rules in the sheets depend on each other. .fixed and .lfixed
''' both pin boxes to the top right of the viewport, and .lfixed comes later to raise z-index from
''' -1 to 1000, so the same date box sits either behind or in front of the messages. Date boxes
''' inside either class are drawn at 40% opacity, stated twice: as opacity and as an alpha filter
''' for IE8 and earlier. Declarations prefixed with * are read only by IE7 and below, which instead
''' gets absolute positioning with a scripted top.
''' </summary>
Public Class DefaultChatViewCSS
    ''' <summary>
    ''' Returns the whole chat sheet as one String. The bullet and emotion rules each show part of
    ''' one image through a small window. .bullet is 5px wide with overflow hidden, so margin-left
    ''' slides the image under it: .read at -18px shows image pixel columns 18 to 22. An .emotion
    ''' box is 16px square, and its image already sits at -5px. So .winking's -75px puts the image's
    ''' left edge at -80px and shows columns 80 to 95. Each later entry in a row adds 25px. .logdate
    ''' .todaydatebox outranks .todaydatebox, which drops its 13px top margin to 0 inside a log
    ''' date.
    ''' </summary>
    Public Shared Function GetMainCSS() As String
        ' The empty XML literal serves as a text buffer. Add with a String appends text content,
        ' and Value returns all of that text joined in order. The #greybk.n_* and #whitebk.n_*
        ' selectors include the id so they outrank the plain #greybk and #whitebk backgrounds; a
        ' bare .n_* class would lose to the id rule. .reply_message clips a reply to one 20px line
        ' ending in an ellipsis. .forward changes only the border colour and cursor, so it has an
        ' effect only when set together with .reply.
        Dim bodyDesign As XElement = <string></string>
        'This is main css of chatform
        bodyDesign.Add("
            body{
            /*margin-top: 0px;*/
            margin: 0px 8px;
            padding:0px;
            overflow-y: auto;
            overflow-x: hidden;
            FONT-FAMILY: Segoe UI;
            font-size:10pt;
            /*white-space: pre;
            white-space: pre-line;
            white-space: pre-wrap;
            word-wrap: break-word;*/
            background-color:#ffffff;
            }
            audio{
            width:260px;
            overflow: hidden;
	          }
            pre{
            margin:0px;
            padding:0px;
            font-family: Segoe UI;
            font-size:10pt;
            /*white-space: pre-line;*/
            white-space: pre-wrap;
            word-wrap: break-word;
            }
            pre a{
            cursor:pointer;
            }
            p {
            margin:0px;
            padding:0px;
            line-height:20px;
            }
            .seal{
            background-color: #6CB3FF;
            width:100%;
            height:100%; 
            z-index:1000;
            top:0; 
            left:0; 
            position:absolute; 
            cursor:pointer;
            vertical-align:middle;
            margin:0 auto;
            background-position:center center;
            background-repeat:no-repeat;
            }
            #greybk {
            background-color:#f7f7f7;
            clear: both;
            width: 100%;
            /*display: inline;*/
            float: left;
            }
            #whitebk {
            background-color:#fcfcfc;
            clear: both;
            width: 100%;
            /*display: inline;*/
            float: left;
            }
             .showmore{
              color:#0078ca;FONT-FAMILY: Segoe UI;font-size:12px;
              cursor:pointer;
              text-decoration: underline;
              clear:both;
              width: 70%;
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
             .msg_timeannounce{
            padding:2px 0px 0px 5px;
            clear:right;
            float:right;
            FONT-FAMILY: Segoe UI;
            font-size:12px;
            color:#A1A1A1;
            width:20%;
            text-align:right;
            } 
            .msg_container{
            clear:both;
            padding-bottom:4px;
            }
            .msg_body{
            color:#000000;FONT-FAMILY: Segoe UI;font-size:10pt;
            float:left;
            display:inline;
            word-wrap: break-word;
            margin:0px 0px 3px 3px;
            padding:0px 2px 2px 2px;
            width:90%;
            box-sizing: border-box;
            position:relative;
            }
            .msg_body a{
            color:#0066cc;
            text-decoration:underline;
            cursor:hand;
            }
            .msg_alertstatus_main{
            width:100%;
            float:left;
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
                /*position:absolute;
                top:50%;
                left:20%;*/
                text-align:center;
                /*background-color:#FFFE5F;*/
                padding:0px 0px 0px 2px;
                word-wrap: break-word;
                /*vertical-align: top;*/
            }
              .msg_request_main
            {
             background-color: #FFFFCE;
                padding:5px;
                position:relative;
                clear:both;
                margin-top:25px;
                margin-left:15px;
                box-shadow: 10px 10px 5px #ded7de;
                border-color: #cecfce;
                border-style:solid;
                width:90%;
                border-width: 1px 0px 0px 1px;
                             }

            .msg_leftgc{
            display:block;
            white-space: nowrap;
            overflow: visible;
            color:#A1A1A1;FONT-FAMILY: Segoe UI;font-size:11px;
            /*float:right;*/
            text-align:right;
            font-weight: bold;
            padding-bottom:5px;

            }
            .msg_signout{
            color:#0072c6;FONT-FAMILY: Segoe UI;font-size:12px;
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
            .todaydatefont{
            font-size:13px;
            font-weight:bold;
            color:#686667;
            text-align:center;
            word-wrap:break-word;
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
            clear:both;
            background-color: #e0e0e0; 
            text-align:center;
            text-color:#686667;
            font-family:arial;
            word-wrap:break-word;
            float:right;
            margin-bottom:-1px;
            }
           .todaydatebox, .yesterdaydatebox{
            padding:5px;
            clear:both;
            background-color: #e0e0e0; 
            text-align:center;
            text-color:#686667;
            font-family:arial;
            word-wrap:break-word;
            float:right;
            margin-top:13px;
            margin-bottom:-1px;
            }
             .dashedline{
            clear:both;            
            border-bottom: 1px dashed #d8d8d8;
            float:right;
            width:100%;
            clear:both;
            background-color:  #FFFFFF;
            }
            .dateheader, .todaydateheader{
              float:left;
              width:100%;
            }
            .logdateheader, .todaylogdateheader{
                display:inline;
            }
            .highlighttext{
            background-color: lime;
            font-weight: bold;
            text-color:white;
            }
            .logfromnamea{
             padding-top:4px;
            vertical-align:middle;
            color:#397dba;
            FONT-FAMILY: Segoe UI;
            font-size:14px;
            float:left;
            width:70%;
            word-wrap: break-word;
            margin:0px 0px 3px 3px;
            padding:0px 2px 2px 2px;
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
            .logfromnamea img{
            vertical-align: top;
            }
            .logdateorange{
            color:#ff9104;
            FONT-FAMILY: Segoe UI;
            font-size:11px;
            font-style:italic;
            /*float:left;*/
            display:inline;
            padding-top:5px;
            clear:both;
            height:25px;
            width:49%;
            vertical-align:top;
            }
            .logdate{
            width:51%;
            display:inline;
            text-align:right;
            float:right;
            }
            img.middle{
            vertical-align:middle;
            }
            img.bottom{
            vertical-align:bottom;
            }
            .logdate .todaydatebox, .logdate .yesterdaydatebox{
                margin-top:0px;
            }
            /*** Bullets ***/
            .bullet{
            clear:both;
            float:left;
            display:inline;
            position:relative;
            width:5px;
            height:10pt;
            margin:0px 0px 0px 15px;
            overflow:hidden;
            vertical-align:top;
            }
            .bullet img{
            vertical-align:middle;
            position:absolute;
            left: 0px;
            bottom:0px;
            top:3px;
            margin-top:1px;
            }
            .bullet img.non-delivered{
            }
            .bullet img.server-delivered{
            margin-left: -6px;
            }
            .bullet img.delivered{
            margin-left: -12px;
            }
            .bullet img.read{
            margin-left: -18px;
            }
            .bullet img.unread{
            margin-left: -24px;
            }
            .bullet img.edit-non-delivered, .bullet img.edit-server-delivered{
            margin-left: -31px;
            }
            .bullet img.edit-delivered{
            margin-left: -41px;
            }
            .bullet img.edit{
            margin-left: -51px;
            }
            .bullet img.o_edit{
            margin-left: -61px;
            }
            .bullet img.delete{
            margin-left: -72px;
            }
            .bullet img.lock-non-delivered, .bullet img.lock-server-delivered{
            margin-left: -82px;
            }
            .bullet img.lock-delivered{
            margin-left: -92px;
            }
            .bullet img.lock{
            margin-left: -102px;
            }
            .bullet img.o_lock{
            margin-left: -112px;
            }
            .edit_bullet{
            height:12pt;
            width:9px;
            margin-left:12px;
            margin-top:-1px;
            }
           .lock_bullet{
            height:12px;
            width:12px;
            margin-left:12px;
            }
            .sep, .bottom_sep, .bottom_8_sep{
            padding: 0 0 0 0;
            clear:both;
            }
            .bottom_sep{
            padding-bottom:4px;            
            }
            .bottom_8_sep{
            padding-bottom:8px;
            }
            .filebullet{
            vertical-align:top;            
            }
            /*** End Bullets ***/
            /*** Emotions ***/
            .emotion{
            width:16px;
            height:16px;
            overflow:hidden;
            position:relative;
            display: inline-block;
            /*float:left;*/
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
            .chat_cmd{
                background-color: #F2F2F2;
                padding:5px;
                position:relative;
                clear:both;
                margin-left:15px;
                width:90%;
            }
            .chat_cmd div{
                padding-bottom:8px;
            }
            .close_cmd{
                position:absolute;
                right:5px;
                top:0px;
                cursor:pointer;
            }
            .previous_message{
                text-align:center;
                /*clear:both;
                float:left;
                width:100%;*/
                padding:5px 0px;
                position:absolute;
                top:-3px;
                left: 49%;
                padding:0px;
                margin:0px;
            }
            .previous_message span{
                background-color:#EAEAEA;                
                color:#555151;
                font-size:12px;
                cursor:pointer;
                padding:0px 4px 1px 4px;
                /*position:absolute;
                top:-3px;
                left: 49%;*/
            }
            .previous_message_img{
                top:2px;
            }
            .previous_message img{
                display:none;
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
                box-sizing: border-box;
            }
            .notify .nickname{
                color:#000000;
            }
            #greybk.notify_container, #whitebk.notify_container{
              padding-top:0px;            
            }
            #greybk.n_success, #whitebk.n_success{
              background-color:#dff0d8;
            }
            .n_primary, #greybk.n_primary, #whitebk.n_primary{
                background-color: #428bca;
                color:#ffffff;
            }
            .n_primary .msg_time, #greybk.n_primary .msg_timeannounce, #whitebk.n_primary .msg_timeannounce{
                color:#cccccc;
            }
            .n_primary .msg_body, .n_primary .nickname, #greybk.n_primary .logfromnamea, #whitebk.n_primary .logfromnamea{
                color:#ffffff;
            }
            .n_primary .msg_body,
            .n_info .msg_body,
            .n_warning .msg_body,
            .n_danger .msg_body,
            .n_success .msg_body{
                margin-left:0px;
                padding-left:0px;
            }
            .n_info, #greybk.n_info, #whitebk.n_info{
                background-color: #d9edf7;
            }
            .n_warning, #greybk.n_warning, #whitebk.n_warning{
                background-color: #fcf8e3;
            }
            .n_danger, #greybk.n_danger, #whitebk.n_danger{
                background-color: #f2dede;
            }
            #subject{
              border:1px solid #A2E5FF;
              background-color:#C7EDFC;
              padding:5px 10px;
              width:100%;
              clear:both;
              box-sizing: border-box;
            }
            .fixed, .lfixed{
            position: fixed;
            top: 0px;
            right: 0px;
            margin-right: 8px;
            z-index:-1;

            /* IE7 and Below*/
            *position: absolute;
            *top: expression(this.offsetParent.scrollTop);
            /* End IE7 and Below*/
            }
            .lfixed{
            z-index:1000;
            }
            .fixed .datebox, .fixed .todaydatebox, .fixed .yesterdaydatebox,
            .lfixed .datebox, .lfixed .todaydatebox, .lfixed .yesterdaydatebox{
            opacity: 0.4;
            filter: alpha(opacity=40); /* For IE8 and earlier */
            }
            .file_container{
            display:inline-block;
            width:100%;
            }
            .plugin_file {
            max-height: 200px;
            max-width: 200px;
            cursor:pointer;
            vertical-align:top;
            }
            .top_load{
            position:absolute;
            top:3px;
            left: 49%;
            padding:0px;
            margin:0px;
            display:none;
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
            .forward{
              border-left: 3px solid orange;
              cursor:default;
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
            ")
        ' Value rather than ToString, so the caller gets the CSS text itself instead of markup
        ' wrapped in string tags with its characters escaped.
        Return bodyDesign.Value
    End Function

    ''' <summary>
    ''' Declared without an As clause, so the return type is Object, holding the assembled String.
    ''' </summary>
    Public Shared Function GetFileCSS()
        ' The result is placed between single quotes inside url(), so it must not itself contain a
        ' single quote or the meter background rule ends early.
        Dim meterWrapImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.meter_outline_new, "meter-outline_new.png")
        ' The first Add below joins the image path straight after url(', so meterWrapImage must be
        ' ready before it. The shared size rule gives .meter-value a width of 100px. Its own later
        ' rule has the same one-class specificity, so it wins with 0%. Its later background-color
        ' likewise replaces the #bdbdbd grey from the shorthand but keeps the image. .meter-text
        ' is placed absolutely at top 0, left 0 of .meter-wrap, which is position:relative, so the
        ' text lies over the bar rather than below it.
        Dim bodyDesign As XElement = <string></string>
        ' Many file transfer parts start with display:none: .meter-container,
        ' .group-meter-container, .m_file, .openfile, .downloadfile, .retryfile, .small_file,
        ' .audio_file and .meter-text. They stay invisible until their display is changed.
        ' .meter-value starts at 0% width, so the progress bar shows empty until its width is set.
        ' .meter-wrap, .meter-value and .meter-text share one 100px by 8px size, which the rule's
        ' own note ties to the background image's size.
        bodyDesign.Add("
            table{
              padding:0px;
              float:left;
            }
            table td{
              vertical-align:top;
            }
            .meter-container{
              /*width:45%;*/
              float:left;
              display:none;
              padding:4px 5px 0px 0px;
            }
            .group-meter-container{
                float:left;
                padding:5px 0px 0px 10px;
                display:none;
            }
            .g_file{
              float:left;            
            }
            .meter{
              float:left;width:60%;            
            }      
            .meter-wrap{
                position: relative;
            }
            .meter-wrap, .meter-value, .meter-text {
                /* The width and height of your image */
                width: 100px; height: 8px;
            }
            .meter-wrap, .meter-value {
                background: #bdbdbd url('" & meterWrapImage)
        ' This text must be added after the first part. Value joins both parts in order, so the
        ' url(' opened there is closed here, giving one background declaration around the image
        ' path.
        bodyDesign.Add("') top left no-repeat;
            }
            .meter-text {
                position: absolute;
                top:0; left:0;
                padding-top: 4px;
	              font-size: 12px; 
                color: #fff;
                text-align: center;
                display:none;
                /*width: 100%;*/
            }
            .meter-wrap{
              /*cursor: pointer;*/
            }
            .meter-value{
              background-color: rgb(77, 164, 243); 
              width: 0%;
            }
            .m_file{
                /*clear:both;*/
                float:left;
                padding:2px 0px 0px 20px;
                display:none;
                white-space: nowrap;
                width:60%
            }
            .pad_left{
                padding-left:70px;
            }
            .filename{
              display:inline;
              padding-left:5px;
              font-size:12px;
              vertical-align:top;
              white-space: nowrap;
            }
             .filesize{
              color:Gray;
              display:inline;
              padding-left:5px;
              font-size:12px;
              vertical-align:top;
            }
            .status, .r_status, .rc_status{
              color:Gray;
              font-size:12px;
              display:inline;
              padding-left:5px;
              white-space:normal;
              vertical-align:top;
            }
            .sending, .receiving{
            padding-left:5px;
            }
            .file_format{
             display:inline;
             /*padding-left:5px;*/
             vertical-align:top;
             height:32px; 
             margin-top:-2px;
             float:left;
            }
            .farrow{
              float:left;
              padding-top:3px;
              width:12px;
              height:12px;
              cursor:pointer;
            }
            .sep_img{
              width:100%;
              height:1px;
              background-repeat:repeat-x;
            }
            .cancel_file, .accept, .openfile, .downloadfile, .retryfile{
              /*width:20%;*/
              padding:4px 0px 0px 4px;
              /*float:left;*/
              display:inline;
              vertical-align:top;
            }
            .retryfile{
              vertical-align:top;
              display:none;
              padding:5px 0px 0px 5px;
              font-size:12px;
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
            .empty{
                font-size:12px;
                height:3px;
            }
            .cancel_file img, .accept img, .openfile img, .downloadfile img, .retryfile img{
              width:46px;height:16px;
            }
            .show_folder{
              color:#0078ca;
            }
            .file{
              float:left;
              display:inline;
              padding-bottom:10px;
              width:90%;
              margin:0px 0px 3px 3px;
              padding:0px 2px 2px 2px;
            }
            .small_file, .audio_file{
            float:left;
            display:none;
            padding:3px 0px 0px 0px;
            }
            .small_file{
            /*width:200px;*/
            }
            /*.audio_file{
            width:300px;
            }*/
            .small_file img{
            cursor:pointer;            
            }
            .single_inline{
            display:inline;
            zoom:1;
            }
            .single_inline_block{
            display:inline;
            width:auto;
            height:35px;
            vertical-align:top;
            white-space: nowrap;
            float:left;
            }
            .s_file_block_size{
            /*width: 165px;*/
            height: 20px;
            display: inline;
            vertical-align: top;
            float:left;
            }
            .r_file_block_size{
            /*width: 170px;*/
            height: 40px;
            vertical-align: top;
            white-space: nowrap;
            float:left;
            }
            .user_status{
              float:left;
              padding:5px 0px 0px 5px;
            }
           ")
        ' Rule order also decides which buttons show. .cancel_file, .accept, .openfile,
        ' .downloadfile and .retryfile first get display:inline with 4px padding. .openfile,
        ' .downloadfile and .retryfile each have a later rule of equal specificity that sets
        ' display:none and new padding. So only .cancel_file and .accept appear by default. Moving
        ' those later rules above the shared one would show .openfile, .downloadfile and
        ' .retryfile at once. Images inside all five are fixed at 46px by 16px.
        Return bodyDesign.Value
    End Function

    ''' <summary>
    ''' Also declared without an As clause, so the result is Object holding the String. It carries
    ''' only a short body and paragraph rule, separate from the main sheet.
    ''' </summary>
    Public Shared Function GetCommonCSS()
        ' No resource image is needed here, so the buffer takes a single Add and the result is the
        ' same on every call.
        Dim bodyDesign As XElement = <string></string>
        ' This body keeps a 3px top margin and leaves its other margins at the browser default.
        ' Its overflow:auto lets scrollbars appear in both directions. The main sheet differs: it
        ' sets 0px 8px margins and hides horizontal overflow. word-wrap is inherited, so
        ' break-word on body lets long words break in every descendant that does not reset it.
        bodyDesign.Add("
            body{
              margin-top: 3px;
              word-wrap: break-word;
              overflow: auto;
              FONT-FAMILY: Segoe UI;
              font-size:10pt;
            }
            p {
             margin:0px;
            }
           ")
        ' Value returns the plain CSS text, not tagged markup.
        Return bodyDesign.Value
    End Function
    ''' <summary>The member's photo beside his messages in a group chat.</summary>
    Public Shared Function GetGroupChatUserProfileCSS() As String
        ' A 12px radius on a 24px square rounds it into a full circle. Float left with a 6px right
        ' margin lets the content that follows run beside the photo. The 1px top margin lowers the
        ' photo slightly against the first line. Being a fixed literal, it needs no XElement
        ' buffer and is returned as is.
        Return ".gc-user-photo{width:24px;height:24px;border-radius:12px;float:left;margin:1px 6px 0 0;}"
    End Function

    ''' <summary>The log window shows the rows without animation.</summary>
    Public Shared Function GetViewlogCSS() As String
        ' .viewlog .msg_body has two classes, so inside an element of class viewlog it beats the
        ' main sheet's plain .msg_body. It sets the left margin to 16px instead of 3px and leaves
        ' the other margins alone. It ties in specificity with the main sheet's .n_primary
        ' .msg_body group, so whichever rule comes later in the page wins. animation:none cancels
        ' any animation that elements of class animated get from other rules, but only below a
        ' .viewlog ancestor.
        Return ".viewlog .msg_body{margin-left:16px;}.viewlog .animated{animation:none;}"
    End Function

End Class
