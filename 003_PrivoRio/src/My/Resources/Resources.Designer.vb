Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New PlaceholderResourceManager("PrivoRio.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property _5voice_chat_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_5voice_chat_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property _7voice_chat_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_7voice_chat_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property accept() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("accept", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_20_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_20_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_20_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_20_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_20_grey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_20_grey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_icon_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_icon_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_icon_orange() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_icon_orange", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_icon_white() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_icon_white", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_icon1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_icon1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_icons_send() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_icons_send", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_icons_thin() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_icons_thin", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack_icons_thin_bg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack_icons_thin_bg", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ack4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ack4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property active_desktop_14() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("active_desktop_14", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property active_mobile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("active_mobile", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add_20px() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_20px", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add_20px_hover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_20px_hover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add_rec_g4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_rec_g4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add_rec_g4_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_rec_g4_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add_rec_green3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_rec_green3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add_user1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_user1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add_user1_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_user1_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add_user2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_user2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add1_blue_1_() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add1_blue_1_", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add2_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property add3_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add3_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property addchatroom() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("addchatroom", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property admin_shield_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("admin_shield_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ai() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ai", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ai_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ai_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ai_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ai_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property align_justify_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("align_justify_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Animated_Sealed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Animated_Sealed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ann3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ann3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property announ() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("announ", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property announ_blue1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("announ_blue1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property announ_blue2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("announ_blue2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property announcement_s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("announcement_s", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property announcementrecent() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("announcementrecent", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property announcementrecent2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("announcementrecent2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_blink_orange() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_blink_orange", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_down_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_down_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_down1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_down1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_down2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_down2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_g_new_down() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_g_new_down", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_g_new_right() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_g_new_right", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_l_active() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_l_active", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_l_active_d() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_l_active_d", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_l_alert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_l_alert", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_l_inactive() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_l_inactive", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_l_inactive_d() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_l_inactive_d", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_left() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_left", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_left_grey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_left_grey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_new_down2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_new_down2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_new_right2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_new_right2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_r_active() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_r_active", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_r_active_12() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_r_active_12", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_r_active_d() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_r_active_d", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_r_alert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_r_alert", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_r_inactive() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_r_inactive", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_r_inactive_d() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_r_inactive_d", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_right() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_right", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_right_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_right_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow_right1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_right1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow11() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow11", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow1s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow1s", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow2s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow2s", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrow2s_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow2s_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrowb() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrowb", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrowbb() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrowbb", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrowblink() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrowblink", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrowdd() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrowdd", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arrowdd2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrowdd2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property attachment() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("attachment", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property attachment_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("attachment_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property audio() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("audio", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property audio_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("audio_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property background() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("background", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property balloon() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("balloon", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property balloons() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("balloons", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property balloons1() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("balloons1", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property bg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg_mouse() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg_mouse", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg_mouse_D() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg_mouse_D", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg_mouse_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg_mouse_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg_mouse_without_photo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg_mouse_without_photo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg_without_photo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg_without_photo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg_without_photo_D() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg_without_photo_D", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg_without_photo_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg_without_photo_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg3_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg3_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg3_1_D() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg3_1_D", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg3_1_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg3_1_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg3_1_without_photo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg3_1_without_photo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg3_without_photo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg3_without_photo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg3_without_photo_D() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg3_without_photo_D", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bg3_without_photo_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bg3_without_photo_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bluetick2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bluetick2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_lb2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_lb2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_lb3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_lb3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_lb4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_lb4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_lt_edit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_lt_edit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_lt2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_lt2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_lt3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_lt3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_lt4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_lt4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_rb2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_rb2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_rb3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_rb3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_rb4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_rb4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_rt2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_rt2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_rt3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_rt3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property box_rt4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("box_rt4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property btn_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property btn_sel2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_sel2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property btn_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_unsel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property btn_unsel2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_unsel2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bubble_bullets_new6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bubble_bullets_new6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bubbledash() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bubbledash", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bullets12() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bullets12", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bullets12_n3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bullets12_n3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property buzz() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("buzz", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property buzz_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("buzz_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property c_gc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("c_gc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property c_gc_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("c_gc_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property c_gc_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("c_gc_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property c_hash() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("c_hash", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property c_hash_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("c_hash_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property c_mail_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("c_mail_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_unsel_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar_unsel_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cancel_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancel_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cancel_new2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancel_new2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cat0_mini() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cat0_mini", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cat1_mini() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cat1_mini", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cat2_mini() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cat2_mini", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cat3_mini() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cat3_mini", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cat4_mini() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cat4_mini", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cgc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cgc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_bot_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_bot_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_bubble() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_bubble", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_bubble1() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_bubble1", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property chat_log() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_log", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_log_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_log_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_right_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_right_arrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_right_arrow2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_right_arrow2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_rooms() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_rooms", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat_rooms_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_rooms_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chat1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Chatt() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Chatt", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property chattab() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chattab", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property circle1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circle1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property circle2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circle2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_18_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_18_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_18_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_18_g2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_g2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_18_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_light", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_18_r() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_r", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_18_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_red", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_18_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property close3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property closegc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("closegc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property closegc1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("closegc1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property closegc2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("closegc2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property closes() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("closes", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property copy_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("copy_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property copy_18_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("copy_18_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property copy2_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("copy2_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property custom_status() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("custom_status", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property custom_status_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("custom_status_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property delete() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property delete_20px() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete_20px", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property delete_20px_hover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete_20px_hover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property delete1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property delete2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property delete2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete2_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property deletebullet1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("deletebullet1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property deletemenu() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("deletemenu", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desk() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desk", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desk_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desk_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desk_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desk_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desk_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desk_unsel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desk_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desk_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desktop_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desktop_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property device_browser() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("device_browser", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property device_desktop() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("device_desktop", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property device_mobile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("device_mobile", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Display_Details_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Display_Details_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property DisplayDetails() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DisplayDetails", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dot_v() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dot_v", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dot_v_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dot_v_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dot_v2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dot_v2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dots_loading() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dots_loading", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dots_loading_g3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dots_loading_g3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_arrow_18b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_arrow_18b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_arrow_18w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_arrow_18w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_arrow_left_13() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_arrow_left_13", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_arrow_left_13_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_arrow_left_13_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_arrow_left_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_arrow_left_light", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_arrow_right_13() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_arrow_right_13", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_arrow_right_13_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_arrow_right_13_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_arrow_right_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_arrow_right_light", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_down() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_down", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property double_down_13() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("double_down_13", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property doubletick() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("doubletick", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property doubletick2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("doubletick2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property down_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down_arrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property down_arrow_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down_arrow_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property down_arrow_trans() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down_arrow_trans", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property down_arrow_trans2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down_arrow_trans2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property down_arrow_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down_arrow_unsel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property downarrow2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("downarrow2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property downarrow2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("downarrow2_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property download_new() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("download_new", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property download1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("download1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property drive_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("drive_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property drive_combine() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("drive_combine", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property drive_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("drive_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property drive_g2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("drive_g2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit_14() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_14", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit_16_1_1_() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_16_1_1_", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit_16_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_16_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit_20px() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_20px", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit_20px_hover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_20px_hover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit_bb() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_bb", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit_gg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_gg", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit2_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit2_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property edit3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property editempty() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("editempty", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property editmenu() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("editmenu", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property editrecent() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("editrecent", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property editrecent_o() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("editrecent_o", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property emaill() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("emaill", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property emoji() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("emoji", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property emoji_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("emoji_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Emotion() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Emotion", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Emotion2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Emotion2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Emotion2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Emotion2_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property escape_messages() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("escape_messages", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property escape_messages_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("escape_messages_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property exit3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("exit3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property exit3_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("exit3_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fdat() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdat", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property file() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("file", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property file_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("file_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property file_downarrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("file_downarrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property file_rightarrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("file_rightarrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property file_send_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("file_send_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property file_send_s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("file_send_s", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fileempty() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fileempty", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fileimage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fileimage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Filters() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Filters", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Filters_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Filters_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fjpg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fjpg", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fmp3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmp3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property folder_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("folder_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property folder_26() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("folder_26", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property folder_outline_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("folder_outline_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property font_bold() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("font_bold", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property font_color() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("font_color", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property font_italic() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("font_italic", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property font_underline() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("font_underline", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property forward_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("forward_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property forward_18_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("forward_18_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property forward_arrow_dark_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("forward_arrow_dark_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property forward_arrow_light_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("forward_arrow_light_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property forward_icon_b_15() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("forward_icon_b_15", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property forward_icon_w_15() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("forward_icon_w_15", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property forward2_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("forward2_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fwmv() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fwmv", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property G_arrow_left() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("G_arrow_left", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property G_arrow_right() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("G_arrow_right", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property g1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("g1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gallery2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gallery2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gallery3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gallery3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gallery3_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gallery3_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gc() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("gc", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property gc_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gc_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gc_new_blue_1_() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gc_new_blue_1_", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property GC21() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("GC21", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property GC31() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("GC31", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property gcc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gcc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property GcExit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GcExit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property GCicon1() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("GCicon1", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property General() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("General", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property general_s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("general_s", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property general_s_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("general_s_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property general_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("general_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Gleft_Arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Gleft_Arrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property globe_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("globe_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property grey_cross() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("grey_cross", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Gright_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Gright_arrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property group() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("group", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property group2() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("group2", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property groups() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("groups", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property groups_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("groups_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property hash() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hash", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property hash_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hash_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property hash_16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("hash_16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property hash_22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hash_22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property hash_25() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hash_25", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property hash_dark_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hash_dark_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property hash_dark_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hash_dark_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property hash_dark_20_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hash_dark_20_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property help_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("help_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property help_16_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("help_16_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property history() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("history", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property history_14() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("history_14", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property history_14_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("history_14_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property history_14_3_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("history_14_3_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property history_14_4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("history_14_4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property idlechat() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("idlechat", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property inbox_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("inbox_arrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property info_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("info_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property info_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("info_unsel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property info_unsel_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("info_unsel_light", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property info_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("info_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Instant() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Instant", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property jquery_002() As String
            Get
                Return ResourceManager.GetString("jquery_002", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property key_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("key_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property leave_today() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_today", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property leave_today_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_today_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property leave_tomorrow3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_tomorrow3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property leave_tomorrow3_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_tomorrow3_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property left_arrow11() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("left_arrow11", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property leftmenu() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leftmenu", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property leftmenu_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leftmenu_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property leftmenu_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leftmenu_light", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property leftmenu_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leftmenu_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property load_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("load_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property load_20_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("load_20_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property load_40() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("load_40", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property load_40_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("load_40_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property loader_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("loader_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property loader_circle_new_1___3_() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("loader_circle_new_1___3_", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lock_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lock_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lock_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lock_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lock_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lock_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lock_open_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lock_open_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lockgreen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lockgreen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lockgrey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lockgrey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lockorange() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lockorange", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property locksettings() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("locksettings", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property locksettings_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("locksettings_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property locksettings_o() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("locksettings_o", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property locksettings1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("locksettings1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property log_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("log_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property log_text_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("log_text_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property logfile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logfile", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ls_38() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ls_38", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ls_connect_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ls_connect_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ls_disconnect_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ls_disconnect_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ls_s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ls_s", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mail_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mail_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mail_alert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mail_alert", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property male() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("male", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Male_online() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Male_online", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property max() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("max", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property max_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("max_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property max1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("max1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property max2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("max2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property max3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("max3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property meeting_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property meeting_18_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_18_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property meeting_n_unsel_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_n_unsel_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property message_notification() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("message_notification", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property meter_outline_new3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meter_outline_new3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mic_off() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mic_off", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mic_on() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mic_on", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mic_on1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mic_on1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property micoffc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("micoffc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property micoffc_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("micoffc_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property miconc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("miconc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property miconc_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("miconc_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property min() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("min", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property min_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("min_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property min2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("min2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property min3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("min3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property minus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("minus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property minus_blue_1_() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("minus_blue_1_", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property miss_call() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("miss_call", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mobile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mobile_offline() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile_offline", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mobile_offline_5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile_offline_5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mobile_offline_7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile_offline_7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mobile_offline2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile_offline2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mobile_online_5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile_online_5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mobile_online_7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile_online_7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mobile2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property more() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("more", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property more_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("more_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property more_18_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("more_18_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property more_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("more_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property more2_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("more2_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property more2_18_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("more2_18_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property move_down_20px() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("move_down_20px", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property move_down_20px_hover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("move_down_20px_hover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property move_up_20px() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("move_up_20px", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property move_up_20px_hover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("move_up_20px_hover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mute1_off() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mute1_off", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mute1_on() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mute1_on", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property muteon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("muteon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network1_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network1_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network10_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network10_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network10_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network10_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network11_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network11_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network11_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network11_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network12_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network12_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network12_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network12_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network13_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network13_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network13_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network13_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network14_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network14_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network14_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network14_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network15_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network15_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network15_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network15_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network16_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network16_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network16_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network16_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network16_16_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network16_16_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network17_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network17_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network17_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network17_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network2_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network2_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network2_10_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network2_10_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network2_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network2_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network3_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network3_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network3_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network3_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network4_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network4_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network4_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network4_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network5_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network5_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network5_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network5_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network6_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network6_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network6_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network6_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network7_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network7_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network7_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network7_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network8_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network8_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network8_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network8_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network9_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network9_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property network9_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("network9_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notes_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notes_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notes_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notes_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notification_8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notification_8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notification_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notification_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notification_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notification_red", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notification_withoutfill() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notification_withoutfill", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Notifyoff2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Notifyoff2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Notifyoff2_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Notifyoff2_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Notifyoff3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Notifyoff3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Notifyon2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Notifyon2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Notifyon2_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Notifyon2_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Notifyon3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Notifyon3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property office_wall_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("office_wall_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property office_wall_381() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("office_wall_381", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property office_wall_fill_38() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("office_wall_fill_38", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property officewall_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("officewall_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property officewall_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("officewall_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property officewall_w_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("officewall_w_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property offline() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offline", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property offlinedown() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offlinedown", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property offlinedown1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offlinedown1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property offlineLeft() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offlineLeft", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property offlineleft1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offlineleft1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property offnotify() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offnotify", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property om_48() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("om_48", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property OM_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OM_icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property OM_icon_grey() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("OM_icon_grey", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property om_icon1() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("om_icon1", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property om_icon32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("om_icon32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property om_idle() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("om_idle", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property om_mail() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("om_mail", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property om_p1() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("om_p1", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property online() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("online", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property online_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("online_arrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property online_arrow1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("online_arrow1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property OnlineArrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OnlineArrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property openfile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("openfile", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ot_25_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ot_25_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property oum_36() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("oum_36", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property peer_server() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("peer_server", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property phone_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("phone_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property photo1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("photo1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property photo2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("photo2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pin_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pin_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pin_16_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pin_16_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pinleft() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pinleft", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pinleft_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pinleft_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pinstraight() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pinstraight", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pinstraight_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pinstraight_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property play_outline_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("play_outline_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property play_outline_18_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("play_outline_18_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property play1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("play1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property play1_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("play1_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property plugin_sep() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("plugin_sep", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property plus_b_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("plus_b_18", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property plus_math_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("plus_math_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property plus_math_20_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("plus_math_20_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property poll() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("poll", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property poll_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("poll_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property poll_color() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("poll_color", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property poll_icon_32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("poll_icon_32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property poll_multi_tick() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("poll_multi_tick", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property poll_multi_tick_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("poll_multi_tick_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property poll_tick() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("poll_tick", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property poll_tick_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("poll_tick_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property preset_message1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("preset_message1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property preset_messages() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("preset_messages", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property preset_messages_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("preset_messages_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property preset2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("preset2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property preset2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("preset2_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property print_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property print_grey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_grey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property print2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property quote_left_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("quote_left_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property quote_right_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("quote_right_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rd_grey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rd_grey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rd_o() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rd_o", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rd_sel_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rd_sel_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property refresh_20px() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refresh_20px", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property refresh_20px_hover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refresh_20px_hover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property RefreshSound_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RefreshSound_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property refreshsound_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refreshsound_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property refreshsound_grey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refreshsound_grey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property refreshvideo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refreshvideo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property refreshvideo_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refreshvideo_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property reminder_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop_accept_32_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop_accept_32_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop_accept_32_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop_accept_32_red", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop_grey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop_grey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop_o() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop_o", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop_play() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop_play", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property remote_desktop_stop() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remote_desktop_stop", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property replymsgarrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("replymsgarrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property restore() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("restore", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property restore_new2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("restore_new2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property restore_new3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("restore_new3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property restore2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("restore2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property restore3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("restore3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property right_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("right_arrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property right_arrow_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("right_arrow_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property right_arrow_trans() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("right_arrow_trans", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property right_arrow_trans2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("right_arrow_trans2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property right_arrow_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("right_arrow_unsel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property save() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("save", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_center() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_center", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_icon_3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_icon_3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_icon_3_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_icon_3_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_left() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_left", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_left_new_active_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_left_new_active_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_left_new_active3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_left_new_active3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_left_new_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_left_new_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_left_new3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_left_new3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_right() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_right", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_right_new_active_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_right_new_active_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_right_new_active3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_right_new_active3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_right_new_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_right_new_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search_right_new3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_right_new3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Search2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Search2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search2_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search2_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property search2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search2_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property searcharrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("searcharrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property searcharrow3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("searcharrow3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property send_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("send_arrow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property send_arrow2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("send_arrow2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property send_arrow2_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("send_arrow2_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property server_service() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server_service", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property server_service_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server_service_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property server1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Settings() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Settings", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property settings_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("settings_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property settings_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("settings_unsel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property settings_unsel_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("settings_unsel_light", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property singletick() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("singletick", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property singletick2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("singletick2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property smile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smile", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property smile_dark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smile_dark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property smile_white() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smile_white", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Snip() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Snip", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Snip_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Snip_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property snipping_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snipping_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property snooze_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snooze_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property snooze_16_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snooze_16_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property snooze_16_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snooze_16_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property snooze_16_c() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snooze_16_c", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property snooze_16_c_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snooze_16_c_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property snooze_16_c2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snooze_16_c2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property star_n5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("star_n5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property star_n5_blue_1_() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("star_n5_blue_1_", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property star1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("star1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property star1_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("star1_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property starg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("starg", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property stary() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("stary", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property staryy() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("staryy", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property status() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("status", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tab_poll() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tab_poll", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property task_n2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_n2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property task_n2_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_n2_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property task_n3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_n3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property task_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property terminal_client_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("terminal_client_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property terminal_client_16_n() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("terminal_client_16_n", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property text() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("text", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property text_s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("text_s", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property text1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("text1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property text1_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("text1_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property theme_22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("theme_22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property thumbs_down() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_down", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property thumbs_down_fill() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_down_fill", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property thumbs_up() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_up", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property thumbs_up_fill() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_up_fill", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tick() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tick", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tick_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tick_b", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tick_b_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tick_b_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tick_grey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tick_grey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tick_grey_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tick_grey_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tick_w_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tick_w_10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tick_w_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tick_w_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tick_white() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tick_white", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trash_14() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trash_14", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trash_14_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trash_14_red", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property uparrow2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("uparrow2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property uparrow2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("uparrow2_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_online_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_online_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_pro() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("user_pro", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property user_pros() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_pros", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_unsel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_unsel_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_unsel_light", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_w", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property useridle2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useridle2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property useridle3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useridle3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property useridle4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useridle4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property useroffline1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useroffline1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property useronline1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useronline1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_10_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_10_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_call_accept_17() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_call_accept_17", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_call_accept_25_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_call_accept_25_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_call_accept_32_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_call_accept_32_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_chat_small5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_chat_small5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_con() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_con", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_con_blue_n() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_con_blue_n", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_con_g1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_con_g1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_con_n() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_con_n", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_conference_38() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_conference_38", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_grey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_grey", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_o() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_o", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_play() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_play", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property video_stop() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("video_stop", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property viewlog_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("viewlog_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Voice() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Voice", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Voice_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Voice_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_call_accept_17() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_call_accept_17", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_call_accept_32_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_call_accept_32_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_call_accept_animation_17() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_call_accept_animation_17", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_call_accept_animation_dark_17() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_call_accept_animation_dark_17", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_call_accept_green_25() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_call_accept_green_25", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_call_close_17() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_call_close_17", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_call_close_25() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_call_close_25", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_call_close_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_call_close_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat_o() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat_o", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat_s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat_s", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat_small10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat_small10", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat_small5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat_small5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat_stop() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat_stop", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voice_chat1_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voice_chat1_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property voicechat_play() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("voicechat_play", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property wall() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("wall", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property wall_16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("wall_16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property wall_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("wall_sel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property wall_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("wall_unsel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property wall_unsel_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("wall_unsel_light", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property wallnew_12() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("wallnew_12", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property wallnew_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("wallnew_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property wallnew_32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("wallnew_32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property workflow_coll() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("workflow_coll", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property play() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("play", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sound2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sound2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property GC1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GC1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cancel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property emotions() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("emotions", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property meter_outline_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meter_outline_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
    End Module
End Namespace
