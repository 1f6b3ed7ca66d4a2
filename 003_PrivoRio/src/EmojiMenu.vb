Imports System.Text

''' <summary>
''' The emoji picker's page (the chat's emoji window and the settings' reaction row): its style and
''' script, and the emoji table the picker and the office wall share: short names and code points.
''' </summary>
Public NotInheritable Class EmojiMenu

    ''' <summary>Entries per picker tab in GetEmojiMap's order: people, nature, objects, places, symbols.</summary>
    Private Const CATEGORY_COUNTS As String = "186,116,229,101,209"

    ''' <summary>
    ''' The emoji table: "name,alias:code points" entries split by "|", the code points in hex
    ''' split by "-" (U+FE0F left out), as the emoji pictures are named.
    ''' </summary>
    Public Shared Function GetEmojiMap() As String
        Return _
        "smile:1f604|smiley:1f603|grinning:1f600|blush:1f60a|relaxed:263a|wink:1f609|heart_eyes:1f60d|kissing_heart:1f618|kissing_closed_eyes:1f61a|kissing:1f617|kissing_smiling_eyes:1f619|stuck_out_tongue_winking_eye:1f61c|stuck_out_tongue_closed_eyes:1f61d|stuck_out_tongue:1f61b|flushed:1f633|grin:1f601|pensive:1f614|relieved:1f60c|unamused:1f612|disappointed:1f61e|persevere:1f623|cry:1f622|joy:1f602|sob:1f62d|sleepy:1f62a|disappointed_relieved:1f625|cold_sweat:1f630|sweat_smile:1f605|sweat:1f613|weary:1f629|tired_face:1f62b|fearful:1f628|scream:1f631|angry:1f620|rage,pout:1f621|triumph:1f624|confounded:1f616|laughing,satisfied:1f606|yum:1f60b|mask:1f637|sunglasses:1f60e|sleeping:1f634|dizzy_face:1f635|astonished:1f632|worried:1f61f|frowning:1f626|anguished:1f627|smiling_imp:1f608|imp:1f47f|open_mouth:1f62e|grimacing:1f62c|neutral_face:1f610|confused:1f615|hushed:1f62f|no_mouth:1f636|innocent:1f607|smirk:1f60f|expressionless:1f611|man_with_gua_pi_mao:1f472|man_with_turban:1f473-200d-2642|police_officer,cop:1f46e|construction_worker:1f477|guardsman:1f482-200d-2642|baby:1f476|boy:1f466|girl:1f467|man:1f468|woman:1f469|older_man:1f474|older_woman:1f475|angel:1f47c|princess:1f478|smiley_cat:1f63a|smile_cat:1f638|heart_eyes_cat:1f63b|kissing_cat:1f63d|smirk_cat:1f63c|scream_cat:1f640|crying_cat_face:1f63f|joy_cat:1f639|pouting_cat:1f63e|japanese_ogre:1f479|japanese_goblin:1f47a|see_no_evil:1f648|hear_no_evil:1f649|speak_no_evil:1f64a|skull:1f480|alien:1f47d|hankey,poop,shit:1f4a9|fire:1f" &
        "525|sparkles:2728|star2:1f31f|dizzy:1f4ab|boom,collision:1f4a5|anger:1f4a2|sweat_drops:1f4a6|droplet:1f4a7|zzz:1f4a4|dash:1f4a8|ear:1f442|eyes:1f440|nose:1f443|tongue:1f445|lips:1f444|+1,thumbsup:1f44d|-1,thumbsdown:1f44e|ok_hand:1f44c|fist_oncoming,facepunch,punch:1f44a|fist_raised,fist:270a|v:270c|wave:1f44b|hand,raised_hand:270b|open_hands:1f450|point_up_2:1f446|point_down:1f447|point_right:1f449|point_left:1f448|raised_hands:1f64c|pray:1f64f|point_up:261d|clap:1f44f|muscle:1f4aa|walking:1f6b6|runner,running:1f3c3|woman_dancing,dancer:1f483|couple:1f46b|family:1f46a|two_men_holding_hands:1f46c|two_women_holding_hands:1f46d|couplekiss:1f48f|couple_with_heart:1f491|dancers:1f46f|ok_woman:1f646-200d-2640|no_good:1f645|tipping_hand_person,information_desk_person:1f481|raising_hand:1f64b|massage:1f486|haircut:1f487|nail_care:1f485|woman_with_veil,bride_with_veil:1f470-200d-2640|bow:1f647|tophat:1f3a9|crown:1f451|womans_hat:1f452|athletic_shoe:1f45f|mans_shoe,shoe:1f45e|sandal:1f461|high_heel:1f460|boot:1f462|shirt,tshirt:1f455|necktie:1f454|womans_clothes:1f45a|dress:1f457|running_shirt_with_sash:1f3bd|jeans:1f456|kimono:1f458|bikini:1f459|briefcase:1f4bc|handbag:1f45c|pouch:1f45d|purse:1f45b|eyeglasses:1f453|ribbon:1f380|closed_umbrella:1f302|lipstick:1f484|yellow_heart:1f49b|blue_heart:1f499|purple_heart:1f49c|green_heart:1f49a|heart:2764|broken_heart:1f494|heartpulse:1f497|heartbeat:1f493|two_hearts:1f495|sparkling_heart:1f496|revolving_hearts:1f49e|cupid:1f498|love_letter:1" &
        "f48c|kiss:1f48b|ring:1f48d|gem:1f48e|bust_in_silhouette:1f464|busts_in_silhouette:1f465|speech_balloon:1f4ac|footprints:1f463|thought_balloon:1f4ad|dog:1f436|wolf:1f43a|cat:1f431|mouse:1f42d|hamster:1f439|rabbit:1f430|frog:1f438|tiger:1f42f|koala:1f428|bear:1f43b|pig:1f437|pig_nose:1f43d|cow:1f42e|boar:1f417|monkey_face:1f435|monkey:1f412|horse:1f434|sheep:1f411|elephant:1f418|panda_face:1f43c|penguin:1f427|bird:1f426|baby_chick:1f424|hatched_chick:1f425|hatching_chick:1f423|chicken:1f414|snake:1f40d|turtle:1f422|bug:1f41b|bee,honeybee:1f41d|ant:1f41c|beetle:1fab2|snail:1f40c|octopus:1f419|shell:1f41a|tropical_fish:1f420|fish:1f41f|dolphin,flipper:1f42c|whale:1f433|whale2:1f40b|cow2:1f404|ram:1f40f|rat:1f400|water_buffalo:1f403|tiger2:1f405|rabbit2:1f407|dragon:1f409|racehorse:1f40e|goat:1f410|rooster:1f413|dog2:1f415|pig2:1f416|mouse2:1f401|ox:1f402|dragon_face:1f432|blowfish:1f421|crocodile:1f40a|camel:1f42b|dromedary_camel:1f42a|leopard:1f406|cat2:1f408|poodle:1f429|feet,paw_prints:1f43e|bouquet:1f490|cherry_blossom:1f338|tulip:1f337|four_leaf_clover:1f340|rose:1f339|sunflower:1f33b|hibiscus:1f33a|maple_leaf:1f341|leaves:1f343|fallen_leaf:1f342|herb:1f33f|ear_of_rice:1f33e|mushroom:1f344|cactus:1f335|palm_tree:1f334|evergreen_tree:1f332|deciduous_tree:1f333|chestnut:1f330|seedling:1f331|blossom:1f33c|globe_with_meridians:1f310|sun_with_face:1f31e|full_moon_with_face:1f31d|new_moon_with_face:1f31a|new_moon:1f311|waxing_crescent_moon:1f312|first_quarter_moon:1f313|moon,waxin" &
        "g_gibbous_moon:1f314|full_moon:1f315|waning_gibbous_moon:1f316|last_quarter_moon:1f317|waning_crescent_moon:1f318|last_quarter_moon_with_face:1f31c|first_quarter_moon_with_face:1f31b|crescent_moon:1f319|earth_africa:1f30d|earth_americas:1f30e|earth_asia:1f30f|volcano:1f30b|milky_way:1f30c|stars:1f320|star:2b50|sunny:2600|partly_sunny:26c5|cloud:2601|zap:26a1|umbrella:2614|snowflake:2744|snowman:26c4|cyclone:1f300|foggy:1f301|rainbow:1f308|ocean:1f30a|bamboo:1f38d|gift_heart:1f49d|dolls:1f38e|school_satchel:1f392|mortar_board:1f393|flags:1f38f|fireworks:1f386|sparkler:1f387|wind_chime:1f390|rice_scene:1f391|jack_o_lantern:1f383|ghost:1f47b|santa:1f385|christmas_tree:1f384|gift:1f381|tanabata_tree:1f38b|tada:1f389|confetti_ball:1f38a|balloon:1f388|crossed_flags:1f38c|crystal_ball:1f52e|movie_camera:1f3a5|camera:1f4f7|video_camera:1f4f9|vhs:1f4fc|cd:1f4bf|dvd:1f4c0|minidisc:1f4bd|floppy_disk:1f4be|computer:1f4bb|iphone:1f4f1|phone,telephone:260e|telephone_receiver:1f4de|pager:1f4df|fax:1f4e0|satellite:1f4e1|tv:1f4fa|radio:1f4fb|loud_sound:1f50a|sound:1f509|speaker:1f508|mute:1f507|bell:1f514|no_bell:1f515|mega:1f4e3|loudspeaker:1f4e2|hourglass_flowing_sand:23f3|hourglass:231b|alarm_clock:23f0|watch:231a|unlock:1f513|lock:1f512|lock_with_ink_pen:1f50f|closed_lock_with_key:1f510|key:1f511|mag_right:1f50e|bulb:1f4a1|flashlight:1f526|high_brightness:1f506|low_brightness:1f505|electric_plug:1f50c|battery:1f50b|mag:1f50d|bath:1f6c0|bathtub:1f6c1|shower:1f6bf|toilet:1f6bd|wrench:1f527|" &
        "nut_and_bolt:1f529|hammer:1f528|door:1f6aa|smoking:1f6ac|bomb:1f4a3|gun:1f52b|hocho,knife:1f52a|pill:1f48a|syringe:1f489|moneybag:1f4b0|yen:1f4b4|dollar:1f4b5|pound:1f4b7|euro:1f4b6|credit_card:1f4b3|money_with_wings:1f4b8|calling:1f4f2|email,e-mail:1f4e7|inbox_tray:1f4e5|outbox_tray:1f4e4|envelope_with_arrow:1f4e9|incoming_envelope:1f4e8|postal_horn:1f4ef|mailbox:1f4eb|mailbox_closed:1f4ea|mailbox_with_mail:1f4ec|mailbox_with_no_mail:1f4ed|postbox:1f4ee|package:1f4e6|memo,pencil:1f4dd|page_facing_up:1f4c4|page_with_curl:1f4c3|bookmark_tabs:1f4d1|bar_chart:1f4ca|chart_with_upwards_trend:1f4c8|chart_with_downwards_trend:1f4c9|scroll:1f4dc|clipboard:1f4cb|date:1f4c5|calendar:1f4c6|card_index:1f4c7|file_folder:1f4c1|open_file_folder:1f4c2|scissors:2702|pushpin:1f4cc|paperclip:1f4ce|black_nib:2712|pencil2:270f|straight_ruler:1f4cf|triangular_ruler:1f4d0|closed_book:1f4d5|green_book:1f4d7|blue_book:1f4d8|orange_book:1f4d9|notebook:1f4d3|notebook_with_decorative_cover:1f4d4|ledger:1f4d2|books:1f4da|book,open_book:1f4d6|bookmark:1f516|name_badge:1f4db|microscope:1f52c|telescope:1f52d|newspaper:1f4f0|art:1f3a8|clapper:1f3ac|microphone:1f3a4|headphones:1f3a7|musical_score:1f3bc|musical_note:1f3b5|notes:1f3b6|musical_keyboard:1f3b9|violin:1f3bb|trumpet:1f3ba|saxophone:1f3b7|guitar:1f3b8|space_invader:1f47e|video_game:1f3ae|black_joker:1f0cf|flower_playing_cards:1f3b4|mahjong:1f004|game_die:1f3b2|dart:1f3af|football:1f3c8|basketball:1f3c0|soccer:26bd|baseball:26be|tennis:1f3be|8ball:1f3" &
        "b1|rugby_football:1f3c9|bowling:1f3b3|golf:26f3|mountain_bicyclist:1f6b5|bicyclist:1f6b4|checkered_flag:1f3c1|horse_racing:1f3c7|trophy:1f3c6|ski:1f3bf|snowboarder:1f3c2|swimmer:1f3ca|surfer:1f3c4|fishing_pole_and_fish:1f3a3|coffee:2615|tea:1f375|sake:1f376|baby_bottle:1f37c|beer:1f37a|beers:1f37b|cocktail:1f378|tropical_drink:1f379|wine_glass:1f377|fork_and_knife:1f374|pizza:1f355|hamburger:1f354|fries:1f35f|poultry_leg:1f357|meat_on_bone:1f356|spaghetti:1f35d|curry:1f35b|fried_shrimp:1f364|bento:1f371|sushi:1f363|fish_cake:1f365|rice_ball:1f359|rice_cracker:1f358|rice:1f35a|ramen:1f35c|stew:1f372|oden:1f362|dango:1f361|egg:1f95a|bread:1f35e|doughnut:1f369|custard:1f36e|icecream:1f366|ice_cream:1f368|shaved_ice:1f367|birthday:1f382|cake:1f370|cookie:1f36a|chocolate_bar:1f36b|candy:1f36c|lollipop:1f36d|honey_pot:1f36f|apple:1f34e|green_apple:1f34f|tangerine,orange,mandarin:1f34a|lemon:1f34b|cherries:1f352|grapes:1f347|watermelon:1f349|strawberry:1f353|peach:1f351|melon:1f348|banana:1f34c|pear:1f350|pineapple:1f34d|sweet_potato:1f360|eggplant:1f346|tomato:1f345|corn:1f33d|house:1f3e0|house_with_garden:1f3e1|school:1f3eb|office:1f3e2|post_office:1f3e3|hospital:1f3e5|bank:1f3e6|convenience_store:1f3ea|love_hotel:1f3e9|hotel:1f3e8|wedding:1f492|church:26ea|department_store:1f3ec|european_post_office:1f3e4|city_sunrise:1f307|city_sunset:1f306|japanese_castle:1f3ef|european_castle:1f3f0|tent:26fa|factory:1f3ed|tokyo_tower:1f5fc|japan:1f5fe|mount_fuji:1f5fb|sunrise_over_mountains:1f" &
        "304|sunrise:1f305|night_with_stars:1f303|statue_of_liberty:1f5fd|bridge_at_night:1f309|carousel_horse:1f3a0|ferris_wheel:1f3a1|fountain:26f2|roller_coaster:1f3a2|ship:1f6a2|boat,sailboat:26f5|speedboat:1f6a4|rowboat:1f6a3|anchor:2693|rocket:1f680|airplane:2708|seat:1f4ba|helicopter:1f681|steam_locomotive:1f682|tram:1f68a|station:1f689|mountain_railway:1f69e|train2:1f686|bullettrain_side:1f684|bullettrain_front:1f685|light_rail:1f688|metro:1f687|monorail:1f69d|railway_car:1f683|train:1f68b|trolleybus:1f68e|bus:1f68c|oncoming_bus:1f68d|blue_car:1f699|oncoming_automobile:1f698|car,red_car:1f697|taxi:1f695|oncoming_taxi:1f696|articulated_lorry:1f69b|truck:1f69a|rotating_light:1f6a8|police_car:1f693|oncoming_police_car:1f694|fire_engine:1f692|ambulance:1f691|minibus:1f690|bike:1f6b2|aerial_tramway:1f6a1|suspension_railway:1f69f|mountain_cableway:1f6a0|tractor:1f69c|barber:1f488|busstop:1f68f|ticket:1f3ab|vertical_traffic_light:1f6a6|traffic_light:1f6a5|warning:26a0|construction:1f6a7|beginner:1f530|fuelpump:26fd|izakaya_lantern,lantern:1f3ee|slot_machine:1f3b0|hotsprings:2668|moyai:1f5ff|circus_tent:1f3aa|performing_arts:1f3ad|round_pushpin:1f4cd|triangular_flag_on_post:1f6a9|jp:1f1ef-1f1f5|kr:1f1f0-1f1f7|de:1f1e9-1f1ea|cn:1f1e8-1f1f3|us:1f1fa-1f1f8|fr:1f1eb-1f1f7|es:1f1ea-1f1f8|it:1f1ee-1f1f9|ru:1f1f7-1f1fa|gb,uk:1f1ec-1f1e7|one:0031-20e3|two:0032-20e3|three:0033-20e3|four:0034-20e3|five:0035-20e3|six:0036-20e3|seven:0037-20e3|eight:0038-20e3|nine:0039-20e3|zero:0030-20e3|keycap_" &
        "ten:1f51f|1234:1f522|hash:0023-20e3|symbols:1f523|arrow_up:2b06|arrow_down:2b07|arrow_left:2b05|arrow_right:27a1|capital_abcd:1f520|abcd:1f521|abc:1f524|arrow_upper_right:2197|arrow_upper_left:2196|arrow_lower_right:2198|arrow_lower_left:2199|left_right_arrow:2194|arrow_up_down:2195|arrows_counterclockwise:1f504|arrow_backward:25c0|arrow_forward:25b6|arrow_up_small:1f53c|arrow_down_small:1f53d|leftwards_arrow_with_hook:21a9|arrow_right_hook:21aa|information_source:2139|rewind:23ea|fast_forward:23e9|arrow_double_up:23eb|arrow_double_down:23ec|arrow_heading_down:2935|arrow_heading_up:2934|ok:1f197|twisted_rightwards_arrows:1f500|repeat:1f501|repeat_one:1f502|new:1f195|up:1f199|cool:1f192|free:1f193|ng:1f196|signal_strength:1f4f6|cinema:1f3a6|koko:1f201|u6307:1f22f|u7a7a:1f233|u6e80:1f235|u5408:1f234|u7981:1f232|ideograph_advantage:1f250|u5272:1f239|u55b6:1f23a|u6709:1f236|u7121:1f21a|restroom:1f6bb|mens:1f6b9|womens:1f6ba|baby_symbol:1f6bc|wc:1f6be|potable_water:1f6b0|put_litter_in_its_place:1f6ae|parking:1f17f|wheelchair:267f|no_smoking:1f6ad|u6708:1f237|u7533:1f238|sa:1f202|m:24c2|passport_control:1f6c2|baggage_claim:1f6c4|left_luggage:1f6c5|customs:1f6c3|accept:1f251|secret:3299|congratulations:3297|cl:1f191|sos:1f198|id:1f194|no_entry_sign:1f6ab|underage:1f51e|no_mobile_phones:1f4f5|do_not_litter:1f6af|non-potable_water:1f6b1|no_bicycles:1f6b3|no_pedestrians:1f6b7|children_crossing:1f6b8|no_entry:26d4|eight_spoked_asterisk:2733|sparkle:2747|negative_squared_cross_mark:274e|" &
        "white_check_mark:2705|eight_pointed_black_star:2734|heart_decoration:1f49f|vs:1f19a|vibration_mode:1f4f3|mobile_phone_off:1f4f4|a:1f170|b:1f171|ab:1f18e|o2:1f17e|diamond_shape_with_a_dot_inside:1f4a0|loop:27bf|recycle:267b|aries:2648|taurus:2649|gemini:264a|cancer:264b|leo:264c|virgo:264d|libra:264e|scorpius:264f|sagittarius:2650|capricorn:2651|aquarius:2652|pisces:2653|ophiuchus:26ce|six_pointed_star:1f52f|atm:1f3e7|chart:1f4b9|heavy_dollar_sign:1f4b2|currency_exchange:1f4b1|copyright:00a9|registered:00ae|tm:2122|x:274c|bangbang:203c|interrobang:2049|exclamation,heavy_exclamation_mark:2757|question:2753|grey_exclamation:2755|grey_question:2754|o:2b55|top:1f51d|end:1f51a|back:1f519|on:1f51b|soon:1f51c|arrows_clockwise:1f503|clock12:1f55b|clock1230:1f567|clock1:1f550|clock130:1f55c|clock2:1f551|clock230:1f55d|clock3:1f552|clock330:1f55e|clock4:1f553|clock430:1f55f|clock5:1f554|clock530:1f560|clock6:1f555|clock7:1f556|clock8:1f557|clock9:1f558|clock10:1f559|clock11:1f55a|clock630:1f561|clock730:1f562|clock830:1f563|clock930:1f564|clock1030:1f565|clock1130:1f566|heavy_multiplication_x:2716|heavy_plus_sign:2795|heavy_minus_sign:2796|heavy_division_sign:2797|spades:2660|hearts:2665|clubs:2663|diamonds:2666|white_flower:1f4ae|100:1f4af|heavy_check_mark:2714|ballot_box_with_check:2611|radio_button:1f518|link:1f517|curly_loop:27b0|wavy_dash:3030|part_alternation_mark:303d|trident:1f531|black_medium_square:25fc|white_medium_square:25fb|black_medium_small_square:25fe|white_medium_small" &
        "_square:25fd|black_small_square:25aa|white_small_square:25ab|small_red_triangle:1f53a|black_square_button:1f532|white_square_button:1f533|black_circle:26ab|white_circle:26aa|red_circle:1f534|large_blue_circle:1f535|small_red_triangle_down:1f53b|white_large_square:2b1c|black_large_square:2b1b|large_orange_diamond:1f536|large_blue_diamond:1f537|small_orange_diamond:1f538|small_blue_diamond:1f539"
    End Function

    Public Shared Function GetStyles() As String
        Return Emojicss.GetEmojiMenuCSS() & vbCrLf &
            "body{margin:0;overflow:hidden;font-family:'Segoe UI';font-size:12px}" &
            "#em-tabs{height:30px;border-bottom:1px solid #ddd;white-space:nowrap}" &
            "#em-tabs span{display:inline-block;width:30px;height:28px;text-align:center;cursor:pointer;border-bottom:2px solid transparent}" &
            "#em-tabs span.active{border-bottom-color:#318CE7}" &
            "#em-grid{overflow-y:auto;padding:4px}" &
            ".em-item{display:inline-block;width:30px;height:30px;text-align:center;cursor:pointer;border-radius:4px}" &
            ".em-item:hover{background:#e8f0fb}" &
            ".em-item img.emojione{width:22px;height:22px;margin-top:4px}"
    End Function

    ''' <summary>
    ''' The picker: emojishow(chatKey) draws the tabs (recent first) into an empty #emoji-box,
    ''' refresh() fits the list to the window, a pick goes to window.external.ConvertEmoji(emoji,
    ''' chatKey) and into the recent list (window.external.getStorge/setStorge);
    ''' replacereactmessage(item) hands a reaction row's emoji to window.external.ReplaceReactMessage.
    ''' </summary>
    Public Shared Function GetJavascript() As String
        Dim path As String = Func.ConvertApostrophe(New Uri(EMOJIIMGPATH & IO.Path.DirectorySeparatorChar, True).AbsoluteUri)
        Dim js As New StringBuilder
        js.Append("var EM_SRC = """).Append(GetEmojiMap()).Append(""";").AppendLine()
        js.Append("var EM_COUNTS = [").Append(CATEGORY_COUNTS).Append("];").AppendLine()
        js.Append("var EM_PATH = '").Append(path).Append("';").AppendLine()
        js.Append(<js><![CDATA[
var EM_KEY = '', EM_LIST = null, EM_MAX_RECENT = 24;
function emChar(code) {
  var p = code.split('-'), s = '', i, cp;
  for (i = 0; i < p.length; i++) {
    cp = parseInt(p[i], 16);
    if (cp > 0xFFFF) { cp -= 0x10000; s += String.fromCharCode(0xD800 + (cp >> 10), 0xDC00 + (cp & 0x3FF)); }
    else s += String.fromCharCode(cp);
  }
  if (/-20e3$/.test(code)) s = s.charAt(0) + String.fromCharCode(0xFE0F, 0x20E3);
  return s;
}
function editreactemoji(html, id) {
  var item = document.getElementById(id);
  if (item) item.innerHTML = html;
}
var EM_RE = null, EM_CHARS = null, EM_NAMES = null;
function emReplace(htm, fn) {
  var list = emList(), s = [], i, c;
  if (!EM_RE) {
    EM_CHARS = {};
    for (i = 0; i < list.length; i++) { c = emChar(list[i].code); EM_CHARS[c] = list[i]; s.push(c); }
    s.sort(function (a, b) { return b.length - a.length; });
    for (i = 0; i < s.length; i++) s[i] = s[i].replace(/[.*+?^${}()|[\]\\]/g, '\\$&');
    EM_RE = new RegExp('(?:' + s.join('|') + ')\uFE0F?', 'g');
  }
  return String(htm).replace(EM_RE, function (m) { return fn(EM_CHARS[m] || EM_CHARS[m.replace(/\uFE0F$/, '')], m); });
}
function getemojicode(htm) {
  return emReplace(htm, function (e) { return ':' + e.name + ':'; });
}
function emoconvertt2(htm) {
  return emReplace(htm, function (e, m) { return '<img class="emojione" alt="' + m + '" src="' + EM_PATH + e.code + '.png" />'; });
}
function getemojiunicode(htm) {
  var i, j, k, n, l = EM_SRC.split('|');
  if (!EM_NAMES) {
    EM_NAMES = {};
    for (i = 0; i < l.length; i++) {
      k = l[i].lastIndexOf(':'); n = l[i].substring(0, k).split(',');
      for (j = 0; j < n.length; j++) EM_NAMES[n[j]] = l[i].substring(k + 1);
    }
  }
  return String(htm).replace(/:([\w+\-]+):/g, function (m, name) { return EM_NAMES.hasOwnProperty(name) ? emChar(EM_NAMES[name]) : m; });
}
function emList() {
  if (EM_LIST) return EM_LIST;
  EM_LIST = [];
  var l = EM_SRC.split('|'), i, k;
  for (i = 0; i < l.length; i++) {
    k = l[i].lastIndexOf(':');
    EM_LIST.push({ name: l[i].substring(0, k).split(',')[0], code: l[i].substring(k + 1) });
  }
  return EM_LIST;
}
function emRecent() {
  var s = '';
  try { s = window.external.getStorge(); } catch (e) { }
  return s ? s.split(',') : [];
}
function emItem(name, code) {
  return "<span class='em-item' title=':" + name + ":' onclick='empick(\"" + code + "\")'><img class='emojione' alt='" + emChar(code) + "' src='" + EM_PATH + code + ".png' /></span>";
}
function emTab(n) {
  var tabs = document.getElementById('em-tabs').getElementsByTagName('span'), i, html = [], list = emList(), start = 0, names = {}, r;
  for (i = 0; i < tabs.length; i++) tabs[i].className = (i === n) ? 'active' : '';
  if (n === 0) {
    for (i = 0; i < list.length; i++) names[list[i].code] = list[i].name;
    r = emRecent();
    for (i = 0; i < r.length; i++) if (names[r[i]]) html.push(emItem(names[r[i]], r[i]));
  } else {
    for (i = 0; i < n - 1; i++) start += EM_COUNTS[i];
    for (i = start; i < start + EM_COUNTS[n - 1] && i < list.length; i++) html.push(emItem(list[i].name, list[i].code));
  }
  document.getElementById('em-grid').innerHTML = html.join('');
}
function emojishow(key) {
  EM_KEY = key || '';
  var box = document.getElementById('emoji-box'), i, tabs = "<span onclick='emTab(0)'>&#9719;</span>";
  if (!box || (box.innerHTML !== '' && !document.getElementById('em-tabs'))) return;
  for (i = 0; i < EM_COUNTS.length; i++) tabs += "<span onclick='emTab(" + (i + 1) + ")'><i class='icon-emoji emoji-cat-" + i + "'></i></span>";
  box.innerHTML = "<div id='em-tabs'>" + tabs + "</div><div id='em-grid'></div>";
  emTab(emRecent().length > 0 ? 0 : 1);
  refresh();
}
function refresh() {
  var grid = document.getElementById('em-grid');
  if (grid) grid.style.height = Math.max(0, document.body.clientHeight - 40) + 'px';
}
function empick(code) {
  var r = emRecent(), i;
  for (i = r.length - 1; i >= 0; i--) if (r[i] === code) r.splice(i, 1);
  r.unshift(code);
  if (r.length > EM_MAX_RECENT) r.length = EM_MAX_RECENT;
  try { window.external.setStorge(r.join(',')); } catch (e) { }
  window.external.ConvertEmoji(emChar(code), EM_KEY);
}
function replacereactmessage(item) {
  var items = item.parentNode.getElementsByTagName('li'), i, img = item.getElementsByTagName('img');
  for (i = 0; i < items.length; i++) items[i].className = '';
  item.className = 'selected';
  window.external.ReplaceReactMessage(img.length > 0 ? img[0].alt : (item.innerText || ''), item.id);
}
]]></js>.Value)
        Return js.ToString()
    End Function

End Class
