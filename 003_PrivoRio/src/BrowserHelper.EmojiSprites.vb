Imports System.Threading
Imports Newtonsoft.Json
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Security.Cryptography
Partial Public Class BrowserHelper


    ''' <summary>
    ''' Returns the stylesheet text that places each emoji class on its sprite sheet. Every rule
    ''' sets only background-position; no rule here sets the image, its size or the element size.
    ''' Each call builds a new XElement and reads its text, so nothing is cached between calls. The
    ''' result is either an empty string or the whole block below, never a part of it.
    ''' </summary>
    Public Shared Function GetReactMiniCSS() As String
        ' When IE_VERSION is 9 or lower, no rules are produced at all. Callers that insert the
        ' result into a page must accept an empty string and still give valid markup. Changing the
        ' bound changes which browser versions get the emoji positions, and nothing else in this
        ' method.
        If IE_VERSION <= 9 Then
            ' Returning here skips building the XML literal entirely, so the cost of the large
            ' element is paid only when the rules will be used.
            Return String.Empty
        End If
        Dim css As XElement = <css>
/*Category 0*/
.emoji-smile{background-position: 1px 1px !important;}
.emoji-smiley{background-position: -20px 1px !important;}
.emoji-grinning{background-position: -41px 1px !important;}
.emoji-blush{background-position: -62px 1px !important;}
.emoji-relaxed{background-position: -84px 1px !important;}
.emoji-wink{background-position: -105px 1px !important;}
.emoji-heart_eyes{background-position: -128px 1px !important;}
.emoji-kissing_heart{background-position: -149px 1px !important;}
.emoji-kissing_closed_eyes{background-position: -170px 1px !important;}
.emoji-kissing{background-position: 1px -20px !important;}
.emoji-kissing_smiling_eyes{background-position: -20px -20px !important;}
.emoji-stuck_out_tongue_winking_eye{background-position: -41px -20px !important;}
.emoji-stuck_out_tongue_closed_eyes{background-position: -62px -20px !important;}
.emoji-stuck_out_tongue{background-position: -84px -20px !important;}
.emoji-flushed{background-position: -106px -20px !important;}
.emoji-grin{background-position: -127px -20px !important;}
.emoji-pensive{background-position: -148px -20px !important;}
.emoji-relieved{background-position: -169px -20px !important;}
.emoji-unamused{background-position: 1px -41px !important;}
.emoji-disappointed{background-position: -20px -41px !important;}
.emoji-dont_tell_anyone{background-position: -42px -41px !important;}
.emoji-sick{background-position: -63px -41px !important;}
.emoji-nerd{background-position: -84px -41px !important;}
.emoji-thinking{background-position: -105px -41px !important;}
.emoji-food{background-position: -127px -41px !important;}
.emoji-tada{background-position: -147px -41px !important;}
.emoji-wilted_flower{background-position: -168px -41px !important;}
.emoji-fingers_crossed{background-position: 1px -63px !important;}
.emoji-headache{background-position: -20px -63px !important;}
.emoji-whistle{background-position: -42px -63px !important;}
.emoji-persevere{background-position: -63px -63px !important;}    
.emoji-cry{background-position: -85px -63px !important;}
.emoji-joy{background-position: -106px -63px !important;}   
.emoji-sob{background-position:-127px -63px !important;} 
.emoji-sleepy{background-position:-148px -63px !important;} 
.emoji-disappointed_relieved{background-position:-169px -63px !important;} 
.emoji-cold_sweat{background-position:1px -84px !important;} 
.emoji-sweat_smile{background-position:-20px -84px !important;} 
.emoji-sweat{background-position:-41px -84px !important;} 
.emoji-weary{background-position:-62px -84px !important;} 
.emoji-tired_face{background-position:-84px -84px !important;} 
.emoji-fearful{background-position:-105px -84px !important;} 
.emoji-scream{background-position:-127px -84px !important;} 
.emoji-angry{background-position:-148px -84px !important;} 
.emoji-rage{background-position:-169px -84px !important;} 
.emoji-triumph{background-position:1px -106px !important;} 
.emoji-confounded{background-position:-20px -106px !important;} 
.emoji-satisfied{background-position:-41px -106px !important;} 
.emoji-yum{background-position:-63px -106px !important;} 
.emoji-mask{background-position:-84px -106px !important;} 
.emoji-sunglasses{background-position:-105px -106px !important;} 
.emoji-sleeping{background-position:-127px -106px !important;} 
.emoji-dizzy_face{background-position:-148px -106px !important;} 
.emoji-astonished{background-position:-169px -106px !important;} 
.emoji-worried{background-position:1px -127px !important;} 
.emoji-frowning{background-position:-20px -127px !important;} 
.emoji-anguished{background-position:-41px -127px !important;} 
.emoji-smiling_imp{background-position:-63px -127px !important;} 
.emoji-imp{background-position:-84px -127px !important;} 
.emoji-open_mouth{background-position:-105px -127px !important;} 
.emoji-grimacing{background-position:-127px -127px !important;} 
.emoji-neutral_face{background-position:-148px -127px !important;} 
.emoji-confused{background-position:-169px -127px !important;} 
.emoji-hushed{background-position:1px -148px !important;} 
.emoji-no_mouth{background-position:-20px -148px !important;} 
.emoji-innocent{background-position:-41px -148px !important;} 
.emoji-smirk{background-position:-63px -148px !important;} 
.emoji-expressionless{background-position:-84px -148px !important;} 
.emoji-man_with_gua_pi_mao{background-position:-105px -148px !important;} 
.emoji-man_with_turban{background-position:-126px -148px !important;} 
.emoji-cop{background-position:-148px -148px !important;} 
.emoji-construction_worker{background-position:-169px -148px !important;} 
.emoji-guardsman{background-position:1px -170px !important;} 
.emoji-baby{background-position:-20px -170px !important;} 
.emoji-boy{background-position:-41px -170px !important;} 
.emoji-girl{background-position:-63px -170px !important;} 
.emoji-man{background-position:-84px -170px !important;} 
.emoji-woman{background-position:-105px -170px !important;} 
.emoji-older_man{background-position:-127px -170px !important;} 
.emoji-older_woman{background-position:-148px -170px !important;} 
.emoji-person_with_blond_hair{background-position:-169px -170px !important;} 
.emoji-angel{background-position:1px -191px !important;} 
.emoji-princess{background-position:-20px -191px !important;} 
.emoji-smiley_cat{background-position:-41px -191px !important;} 
.emoji-smile_cat{background-position:-63px -191px !important;} 
.emoji-heart_eyes_cat{background-position:-84px -191px !important;} 
.emoji-kissing_cat{background-position:-105px -191px !important;} 
.emoji-smirk_cat{background-position:-126px -191px !important;} 
.emoji-scream_cat{background-position:-148px -191px !important;} 
.emoji-crying_cat_face{background-position:-169px -191px !important;} 
.emoji-joy_cat{background-position:1px -213px !important;} 
.emoji-japanese_ogre{background-position:-20px -213px !important;} 
.emoji-japanese_goblin{background-position:-41px -213px !important;} 
.emoji-see_no_evil{background-position:-63px -213px !important;} 
.emoji-hear_no_evil{background-position:-84px -213px !important;} 
.emoji-speak_no_evil{background-position:-105px -213px !important;} 
.emoji-skull{background-position:-127px -213px !important;} 
.emoji-alien{background-position:-148px -213px !important;} 
.emoji-fire{background-position:-169px -213px !important;} 
.emoji-sparkles{background-position:2px -234px !important;} 
.emoji-star2{background-position:-20px -234px !important;} 
.emoji-dizzy{background-position:-41px -234px !important;} 
.emoji-boom{background-position:-63px -234px !important;} 
.emoji-anger{background-position:-84px -234px !important;} 
.emoji-sweat_drops{background-position:-105px -234px !important;} 
.emoji-droplet{background-position:-127px -234px !important;} 
.emoji-zzz{background-position:-148px -234px !important;} 
.emoji-dash{background-position:-169px -234px !important;} 
.emoji-ear{background-position:1px -256px !important;} 
.emoji-eyes{background-position:-20px -256px !important;} 
.emoji-nose{background-position:-41px -256px !important;} 
.emoji-tongue{background-position:-63px -256px !important;} 
.emoji-lips{background-position:-84px -256px !important;} 
.emoji-thumbsup {background-position:-105px -256px !important;} 
.emoji-thumbsdown {background-position:-127px -256px !important;} 
.emoji-ok_hand{background-position:-148px -256px !important;} 
.emoji-facepunch{background-position:-169px -256px !important;} 
.emoji-fist{background-position:1px -277px !important;} 
.emoji-v{background-position:-20px -277px !important;} 
.emoji-wave{background-position:-42px -277px !important;} 
.emoji-hand{background-position:-63px -277px !important;} 
.emoji-open_hands{background-position:-84px -277px !important;} 
.emoji-point_up_2{background-position:-105px -277px !important;} 
.emoji-point_down{background-position:-127px -277px !important;} 
.emoji-point_right{background-position:-148px -277px !important;} 
.emoji-point_left{background-position:-169px -277px !important;} 
.emoji-raised_hands{background-position:1px -299px !important;} 
.emoji-pray{background-position:-20px -299px !important;} 
.emoji-point_up{background-position:-42px -299px !important;} 
.emoji-clap{background-position:-63px -299px !important;} 
.emoji-muscle{background-position:-84px -299px !important;} 
.emoji-walking{background-position:-105px -299px !important;} 
.emoji-runner {background-position:-127px -299px !important;} 
.emoji-dancer{background-position:-148px -299px !important;} 
.emoji-couple{background-position:-169px -299px !important;} 
.emoji-family{background-position:1px -319px !important;} 
.emoji-two_men_holding_hands{background-position:-20px -319px !important;} 
.emoji-two_women_holding_hands{background-position:-42px -319px !important;} 
.emoji-couplekiss{background-position:-63px -319px !important;} 
.emoji-couple_with_heart{background-position:-84px -319px !important;} 
.emoji-dancers{background-position:-105px -319px !important;} 
.emoji-ok_woman{background-position:-127px -319px !important;} 
.emoji-no_good{background-position:-148px -319px !important;} 
.emoji-information_desk_person{background-position:-169px -319px !important;} 
.emoji-raising_hand{background-position:1px -341px !important;} 
.emoji-massage{background-position:-20px -341px !important;} 
.emoji-haircut{background-position:-40px -341px !important;} 
.emoji-nail_care{background-position:-63px -341px !important;} 
.emoji-bride_with_veil{background-position:-84px -341px !important;} 
.emoji-person_with_pouting_face{background-position:-105px -341px !important;} 
.emoji-person_frowning{background-position:-127px -341px !important;} 
.emoji-bow{background-position:-148px -341px !important;} 
.emoji-tophat{background-position:-169px -341px !important;} 
.emoji-crown{background-position:1px -362px !important;} 
.emoji-womans_hat{background-position:-20px -362px !important;} 
.emoji-athletic_shoe{background-position:-42px -362px !important;} 
.emoji-mans_shoe {background-position:-63px -362px !important;} 
.emoji-sandal{background-position:-84px -362px !important;} 
.emoji-high_heel{background-position:-105px -362px !important;} 
.emoji-boot{background-position:-127px -362px !important;} 
.emoji-shirt {background-position:-148px -362px !important;} 
.emoji-necktie{background-position:-169px -362px !important;} 
.emoji-womans_clothes{background-position:1px -383px !important;} 
.emoji-dress{background-position:-20px -383px !important;} 
.emoji-running_shirt_with_sash{background-position:-42px -383px !important;} 
.emoji-jeans{background-position:-63px -383px !important;} 
.emoji-kimono{background-position:-84px -383px !important;} 
.emoji-briefcase{background-position:-105px -383px !important;} 
.emoji-handbag{background-position:-127px -383px !important;} 
.emoji-pouch{background-position:-148px -383px !important;} 
.emoji-purse{background-position:-169px -383px !important;} 
.emoji-eyeglasses{background-position:1px -405px!important;} 
.emoji-ribbon{background-position:-20px -405px!important;} 
.emoji-closed_umbrella{background-position:-42px -405px!important;} 
.emoji-lipstick{background-position:-63px -405px!important;} 
.emoji-yellow_heart{background-position:-84px -405px!important;} 
.emoji-blue_heart{background-position:-105px -405px !important;} 
.emoji-purple_heart{background-position:-127px -405px !important;} 
.emoji-green_heart{background-position:-148px -405px !important;} 
.emoji-heart{background-position:-169px -405px !important;} 
.emoji-broken_heart{background-position:1px -426px !important;} 
.emoji-heartpulse{background-position:-20px -426px !important;} 
.emoji-heartbeat{background-position:-42px -426px !important;}  
.emoji-two_hearts{background-position:-63px -426px !important;} 
.emoji-sparkling_heart{background-position:-84px -426px !important;} 
.emoji-revolving_hearts{background-position:-105px -426px !important;}  
.emoji-cupid{background-position:-127px -426px !important;} 
.emoji-love_letter{background-position:-148px -426px !important;} 
.emoji-kiss{background-position:-169px -426px !important;} 
.emoji-ring{background-position:1px -447px !important;} 
.emoji-gem{background-position:-20px -447px !important;} 
.emoji-bust_in_silhouette{background-position:-42px -447px !important;} 
.emoji-busts_in_silhouette{background-position:-63px -447px !important;} 
.emoji-speech_balloon{background-position:-84px -447px !important;} 
.emoji-footprints{background-position:-105px -447px !important;} 
.emoji-thought_balloon{background-position:-127px -447px !important;} 

    /*Category 1*/
.emoji-dog{background-position:2px 2px!important;} 
.emoji-wolf{background-position:-19px 2px!important;} 
.emoji-cat{background-position:-40px 2px!important;} 
.emoji-mouse{background-position:-61px 2px!important;} 
.emoji-hamster{background-position:-82px 2px!important;} 
.emoji-rabbit{background-position:-103px 2px!important;} 
.emoji-frog{background-position:-124px 2px!important;} 
.emoji-tiger{background-position:-145px 2px!important;} 
.emoji-koala{background-position:-166px 2px!important;} 
.emoji-bear{background-position:2px -19px!important;} 
.emoji-pig{background-position:-19px -19px!important;} 
.emoji-pig_nose{background-position:-40px -19px!important;} 
.emoji-cow{background-position:-61px -19px!important;} 
.emoji-boar{background-position:-82px -19px!important;} 
.emoji-monkey_face{background-position:-103px -19px!important;} 
.emoji-monkey{background-position:-124px -19px!important;} 
.emoji-horse{background-position:-145px -19px!important;} 
.emoji-sheep{background-position:-166px -19px!important;} 
.emoji-elephant{background-position:2px -40px!important;} 
.emoji-panda_face{background-position:-19px -40px!important;} 
.emoji-penguin{background-position:-40px -40px!important;} 
.emoji-bird{background-position:-61px -40px!important;} 
.emoji-baby_chick{background-position:-82px -40px!important;} 
.emoji-hatched_chick{background-position:-103px -40px!important;} 
.emoji-hatching_chick{background-position:-124px -40px!important;} 
.emoji-chicken{background-position:-145px -40px!important;} 
.emoji-snake{background-position:-166px -40px!important;} 
.emoji-turtle{background-position:2px -61px!important;} 
.emoji-bug{background-position:-19px -61px!important;} 
.emoji-bee{background-position:-40px -61px!important;} 
.emoji-ant{background-position:-61px -61px!important;} 
.emoji-beetle{background-position:-82px -61px!important;} 
.emoji-snail{background-position:-103px -61px!important;} 
.emoji-octopus{background-position:-124px -61px!important;} 
.emoji-shell{background-position:-145px -61px!important;} 
.emoji-tropical_fish{background-position:-166px -61px!important;} 
.emoji-fish{background-position:2px -82px!important;} 
.emoji-dolphin{background-position:-19px -82px!important;} 
.emoji-whale{background-position:-40px -82px!important;} 
.emoji-whale2{background-position:-61px -82px!important;} 
.emoji-cow2{background-position:-82px -82px!important;} 
.emoji-ram{background-position:-103px -82px!important;} 
.emoji-rat{background-position:-124px -82px!important;} 
.emoji-water_buffalo{background-position:-145px -82px!important;} 
.emoji-tiger2{background-position:-166px -82px!important;} 
.emoji-rabbit2{background-position:2px -103px!important;} 
.emoji-dragon{background-position:-19px -103px!important;} 
.emoji-racehorse{background-position:-40px -103px!important;} 
.emoji-goat{background-position:-61px -103px!important;} 
.emoji-rooster{background-position:-82px -103px!important;} 
.emoji-dog2{background-position:-103px -103px!important;} 
.emoji-pig2{background-position:-124px -103px!important;} 
.emoji-mouse2{background-position:-145px -103px!important;} 
.emoji-ox{background-position:-166px -103px!important;} 
.emoji-dragon_face{background-position:2px -124px!important;} 
.emoji-blowfish{background-position:-19px -124px!important;} 
.emoji-crocodile{background-position:-40px -124px!important;} 
.emoji-camel{background-position:-61px -124px!important;} 
.emoji-dromedary_camel{background-position:-82px -124px!important;} 
.emoji-leopard{background-position:-103px -124px!important;} 
.emoji-cat2{background-position:-124px -124px!important;} 
.emoji-poodle{background-position:-145px -124px!important;} 
.emoji-feet{background-position:-166px -124px!important;} 
.emoji-bouquet{background-position:2px -145px!important;} 
.emoji-cherry_blossom{background-position:-19px -145px!important;} 
.emoji-tulip{background-position:-40px -145px!important;} 
.emoji-four_leaf_clover{background-position:-61px -145px!important;} 
.emoji-rose{background-position:-82px -145px!important;} 
.emoji-sunflower{background-position:-103px -145px!important;} 
.emoji-hibiscus{background-position:-124px -145px!important;} 
.emoji-maple_leaf{background-position:-145px -145px!important;} 
.emoji-leaves{background-position:-166px -145px!important;} 
.emoji-fallen_leaf{background-position:2px -166px!important;} 
.emoji-herb{background-position:-19px -166px!important;} 
.emoji-ear_of_rice{background-position:-40px -166px!important;} 
.emoji-mushroom{background-position:-61px -166px!important;} 
.emoji-cactus{background-position:-82px -166px!important;} 
.emoji-palm_tree{background-position:-103px -166px!important;} 
.emoji-evergreen_tree{background-position:-124px -166px!important;} 
.emoji-deciduous_tree{background-position:-145px -166px!important;} 
.emoji-chestnut{background-position:-166px -166px!important;} 
.emoji-seedling{background-position:2px -187px!important;} 
.emoji-blossom{background-position:-19px -187px!important;} 
.emoji-globe_with_meridians{background-position:-40px -187px!important;} 
.emoji-sun_with_face{background-position:-61px -187px!important;} 
.emoji-full_moon_with_face{background-position:-82px -187px!important;} 
.emoji-new_moon_with_face{background-position:-103px -187px!important;} 
.emoji-new_moon{background-position:-124px -187px!important;} 
.emoji-waxing_crescent_moon{background-position:-145px -187px!important;} 
.emoji-first_quarter_moon{background-position:-166px -187px!important;} 
.emoji-moon{background-position:2px -208px!important;} 
.emoji-full_moon{background-position:-19px -208px!important;} 
.emoji-waning_gibbous_moon{background-position:-40px -208px!important;} 
.emoji-last_quarter_moon{background-position:-61px -208px!important;} 
.emoji-waning_crescent_moon{background-position:-82px -208px!important;} 
.emoji-last_quarter_moon_with_face{background-position:-103px -208px!important;} 
.emoji-first_quarter_moon_with_face{background-position:-124px -208px!important;} 
.emoji-crescent_moon{background-position:-145px -208px!important;} 
.emoji-earth_africa{background-position:-166px -208px!important;} 
.emoji-earth_americas{background-position:2px -229px!important;} 
.emoji-earth_asia{background-position:-19px -229px!important;} 
.emoji-volcano{background-position:-40px -229px!important;} 
.emoji-milky_way{background-position:-61px -229px!important;} 
.emoji-stars{background-position:-82px -229px!important;} 
.emoji-star{background-position:-103px -229px!important;} 
.emoji-sunny{background-position:-124px -229px!important;} 
.emoji-partly_sunny{background-position:-145px -229px!important;} 
.emoji-cloud{background-position:-166px -229px!important;} 
.emoji-zap{background-position:2px -250px!important;} 
.emoji-umbrella{background-position:-19px -250px!important;} 
.emoji-snowflake{background-position:-40px -250px!important;} 
.emoji-snowman{background-position:-61px -250px!important;} 
.emoji-cyclone{background-position:-82px -250px!important;} 
.emoji-foggy{background-position:-103px -250px!important;} 
.emoji-rainbow{background-position:-124px -250px!important;} 
.emoji-ocean{background-position:-145px -250px!important;}

    /*Category 2*/
.emoji-bamboo{background-position:2px 2px!important;} 
.emoji-gift_heart{background-position:-19px 2px!important;} 
.emoji-dolls{background-position:-40px 2px!important;} 
.emoji-school_satchel{background-position:-61px 2px!important;} 
.emoji-mortar_board{background-position:-82px 2px!important;} 
.emoji-flags{background-position:-103px 2px!important;} 
.emoji-fireworks{background-position:-124px 2px!important;} 
.emoji-sparkler{background-position:-145px 2px!important;} 
.emoji-wind_chime{background-position:-166px 2px!important;} 
.emoji-rice_scene{background-position:2px -19px!important;} 
.emoji-jack_o_lantern{background-position:-19px -19px!important;} 
.emoji-ghost{background-position:-40px -19px!important;} 
.emoji-santa{background-position:-61px -19px!important;} 
.emoji-christmas_tree{background-position:-82px -19px!important;} 
.emoji-gift{background-position:-103px -19px!important;} 
.emoji-tanabata_tree{background-position:-124px -19px!important;} 
.emoji-cat-2.emoji-tada{background-position:-145px -19px!important;} 
.emoji-confetti_ball{background-position:-166px -19px!important;} 
.emoji-balloon{background-position:2px -40px!important;} 
.emoji-crossed_flags{background-position:-19px -40px!important;} 
.emoji-crystal_ball{background-position:-40px -40px!important;} 
.emoji-movie_camera{background-position:-61px -40px!important;} 
.emoji-camera{background-position:-82px -40px!important;} 
.emoji-video_camera{background-position:-103px -40px!important;} 
.emoji-vhs{background-position:-124px -40px!important;} 
.emoji-cd{background-position:-145px -40px!important;} 
.emoji-dvd{background-position:-166px -40px!important;} 
.emoji-minidisc{background-position:2px -61px!important;} 
.emoji-floppy_disk{background-position:-19px -61px!important;} 
.emoji-computer{background-position:-40px -61px!important;} 
.emoji-iphone{background-position:-61px -61px!important;} 
.emoji-phone{background-position:-82px -61px!important;} 
.emoji-telephone_receiver{background-position:-103px -61px!important;} 
.emoji-pager{background-position:-124px -61px!important;} 
.emoji-fax{background-position:-145px -61px!important;} 
.emoji-satellite{background-position:-166px -61px!important;} 
.emoji-tv{background-position:2px -82px!important;} 
.emoji-radio{background-position:-19px -82px!important;} 
.emoji-loud_sound{background-position:-40px -82px!important;} 
.emoji-sound{background-position:-61px -82px!important;} 
.emoji-speaker{background-position:-82px -82px!important;} 
.emoji-mute{background-position:-103px -82px!important;} 
.emoji-bell{background-position:-124px -82px!important;} 
.emoji-no_bell{background-position:-145px -82px!important;} 
.emoji-mega{background-position:-166px -82px!important;} 
.emoji-loudspeaker{background-position:2px -103px!important;} 
.emoji-hourglass_flowing_sand{background-position:-19px -103px!important;} 
.emoji-hourglass{background-position:-40px -103px!important;} 
.emoji-alarm_clock{background-position:-61px -103px!important;} 
.emoji-watch{background-position:-82px -103px!important;} 
.emoji-unlock{background-position:-103px -103px!important;} 
.emoji-lock{background-position:-124px -103px!important;} 
.emoji-lock_with_ink_pen{background-position:-145px -103px!important;} 
.emoji-closed_lock_with_key{background-position:-166px -103px!important;} 
.emoji-key{background-position:2px -124px!important;} 
.emoji-mag_right{background-position:-19px -124px!important;} 
.emoji-bulb{background-position:-40px -124px!important;} 
.emoji-flashlight{background-position:-61px -124px!important;} 
.emoji-high_brightness{background-position:-82px -124px!important;} 
.emoji-low_brightness{background-position:-103px -124px!important;} 
.emoji-electric_plug{background-position:-124px -124px!important;} 
.emoji-battery{background-position:-145px -124px!important;} 
.emoji-mag{background-position:-166px -124px!important;} 
.emoji-bath{background-position:2px -145px!important;} 
.emoji-bathtub{background-position:-19px -145px!important;} 
.emoji-shower{background-position:-40px -145px!important;} 
.emoji-toilet{background-position:-61px -145px!important;} 
.emoji-wrench{background-position:-82px -145px!important;} 
.emoji-nut_and_bolt{background-position:-103px -145px!important;} 
.emoji-hammer{background-position:-124px -145px!important;} 
.emoji-door{background-position:-145px -145px!important;} 
.emoji-smoking{background-position:-166px -145px!important;} 
.emoji-bomb{background-position:2px -166px!important;} 
.emoji-gun{background-position:-19px -166px!important;} 
.emoji-hocho{background-position:-40px -166px!important;} 
.emoji-pill{background-position:-61px -166px!important;} 
.emoji-syringe{background-position:-82px -166px!important;} 
.emoji-moneybag{background-position:-103px -166px!important;} 
.emoji-yen{background-position:-124px -166px!important;} 
.emoji-dollar{background-position:-145px -166px!important;} 
.emoji-pound{background-position:-166px -166px!important;} 
.emoji-euro{background-position:2px -187px!important;} 
.emoji-credit_card{background-position:-19px -187px!important;} 
.emoji-money_with_wings{background-position:-40px -187px!important;} 
.emoji-calling{background-position:-61px -187px!important;} 
.emoji-e-mail{background-position:-82px -187px!important;} 
.emoji-inbox_tray{background-position:-103px -187px!important;} 
.emoji-outbox_tray{background-position:-124px -187px!important;} 
.emoji-email{background-position:-145px -187px!important;} 
.emoji-envelope_with_arrow{background-position:-166px -187px!important;} 
.emoji-incoming_envelope{background-position:2px -208px!important;} 
.emoji-postal_horn{background-position:-19px -208px!important;} 
.emoji-mailbox{background-position:-40px -208px!important;} 
.emoji-mailbox_closed{background-position:-61px -208px!important;} 
.emoji-mailbox_with_mail{background-position:-82px -208px!important;} 
.emoji-mailbox_with_no_mail{background-position:-103px -208px!important;} 
.emoji-postbox{background-position:-124px -208px!important;} 
.emoji-package{background-position:-145px -208px!important;} 
.emoji-memo{background-position:-166px -208px!important;} 
.emoji-page_facing_up{background-position:2px -229px!important;} 
.emoji-page_with_curl{background-position:-19px -229px!important;} 
.emoji-bookmark_tabs{background-position:-40px -229px!important;} 
.emoji-bar_chart{background-position:-61px -229px!important;} 
.emoji-chart_with_upwards_trend{background-position:-82px -229px!important;} 
.emoji-chart_with_downwards_trend{background-position:-103px -229px!important;} 
.emoji-scroll{background-position:-124px -229px!important;} 
.emoji-clipboard{background-position:-145px -229px!important;} 
.emoji-date{background-position:-166px -229px!important;} 
.emoji-calendar{background-position:2px -250px!important;} 
.emoji-card_index{background-position:-19px -250px!important;} 
.emoji-file_folder{background-position:-40px -250px!important;} 
.emoji-open_file_folder{background-position:-61px -250px!important;} 
.emoji-scissors{background-position:-82px -250px!important;} 
.emoji-pushpin{background-position:-103px -250px!important;} 
.emoji-paperclip{background-position:-124px -250px!important;} 
.emoji-black_nib{background-position:-145px -250px!important;} 
.emoji-pencil2{background-position:-166px -250px!important;} 
.emoji-straight_ruler{background-position:2px -271px!important;} 
.emoji-triangular_ruler{background-position:-19px -271px!important;} 
.emoji-closed_book{background-position:-40px -271px!important;} 
.emoji-green_book{background-position:-61px -271px!important;} 
.emoji-blue_book{background-position:-82px -271px!important;} 
.emoji-orange_book{background-position:-103px -271px!important;} 
.emoji-notebook{background-position:-124px -271px!important;} 
.emoji-notebook_with_decorative_cover{background-position:-145px -271px!important;} 
.emoji-ledger{background-position:-166px -271px!important;} 
.emoji-books{background-position:2px -292px!important;} 
.emoji-book{background-position:-19px -292px!important;} 
.emoji-bookmark{background-position:-40px -292px!important;} 
.emoji-name_badge{background-position:-61px -292px!important;} 
.emoji-microscope{background-position:-82px -292px!important;} 
.emoji-telescope{background-position:-103px -292px!important;} 
.emoji-newspaper{background-position:-124px -292px!important;} 
.emoji-art{background-position:-145px -292px!important;} 
.emoji-clapper{background-position:-166px -292px!important;} 
.emoji-microphone{background-position:2px -313px!important;} 
.emoji-headphones{background-position:-19px -313px!important;} 
.emoji-musical_score{background-position:-40px -313px!important;} 
.emoji-musical_note{background-position:-61px -313px!important;} 
.emoji-notes{background-position:-82px -313px!important;} 
.emoji-musical_keyboard{background-position:-103px -313px!important;} 
.emoji-violin{background-position:-124px -313px!important;} 
.emoji-trumpet{background-position:-145px -313px!important;} 
.emoji-saxophone{background-position:-166px -313px!important;} 
.emoji-guitar{background-position:2px -334px!important;} 
.emoji-space_invader{background-position:-19px -334px!important;} 
.emoji-video_game{background-position:-40px -334px!important;} 
.emoji-black_joker{background-position:-61px -334px!important;} 
.emoji-flower_playing_cards{background-position:-82px -334px!important;} 
.emoji-mahjong{background-position:-103px -334px!important;} 
.emoji-game_die{background-position:-124px -334px!important;} 
.emoji-dart{background-position:-145px -334px!important;} 
.emoji-football{background-position:-166px -334px!important;} 
.emoji-basketball{background-position:2px -355px!important;} 
.emoji-soccer{background-position:-19px -355px!important;} 
.emoji-baseball{background-position:-40px -355px!important;} 
.emoji-tennis{background-position:-61px -355px!important;} 
.emoji-8ball{background-position:-82px -355px!important;} 
.emoji-rugby_football{background-position:-103px -355px!important;} 
.emoji-bowling{background-position:-124px -355px!important;} 
.emoji-golf{background-position:-145px -355px!important;} 
.emoji-mountain_bicyclist{background-position:-166px -355px!important;} 
.emoji-bicyclist{background-position:2px -376px!important;} 
.emoji-checkered_flag{background-position:-19px -376px!important;} 
.emoji-horse_racing{background-position:-40px -376px!important;} 
.emoji-trophy{background-position:-61px -376px!important;} 
.emoji-ski{background-position:-82px -376px!important;} 
.emoji-snowboarder{background-position:-103px -376px!important;} 
.emoji-swimmer{background-position:-124px -376px!important;} 
.emoji-surfer{background-position:-145px -376px!important;} 
.emoji-fishing_pole_and_fish{background-position:-166px -376px!important;} 
.emoji-coffee{background-position:2px -397px!important;} 
.emoji-tea{background-position:-19px -397px!important;} 
.emoji-sake{background-position:-40px -397px!important;} 
.emoji-baby_bottle{background-position:-61px -397px!important;} 
.emoji-beer{background-position:-82px -397px!important;} 
.emoji-beers{background-position:-103px -397px!important;} 
.emoji-cocktail{background-position:-124px -397px!important;} 
.emoji-tropical_drink{background-position:-145px -397px!important;} 
.emoji-wine_glass{background-position:-166px -397px!important;} 
.emoji-fork_and_knife{background-position:2px -418px!important;} 
.emoji-pizza{background-position:-19px -418px!important;} 
.emoji-hamburger{background-position:-40px -418px!important;} 
.emoji-fries{background-position:-61px -418px!important;} 
.emoji-poultry_leg{background-position:-82px -418px!important;} 
.emoji-meat_on_bone{background-position:-103px -418px!important;} 
.emoji-spaghetti{background-position:-124px -418px!important;} 
.emoji-curry{background-position:-145px -418px!important;} 
.emoji-fried_shrimp{background-position:-166px -418px!important;} 
.emoji-bento{background-position:2px -439px!important;} 
.emoji-sushi{background-position:-19px -439px!important;} 
.emoji-fish_cake{background-position:-40px -439px!important;} 
.emoji-rice_ball{background-position:-61px -439px!important;} 
.emoji-rice_cracker{background-position:-82px -439px!important;} 
.emoji-rice{background-position:-103px -439px!important;} 
.emoji-ramen{background-position:-124px -439px!important;} 
.emoji-stew{background-position:-145px -439px!important;} 
.emoji-oden{background-position:-166px -439px!important;} 
.emoji-dango{background-position:2px -460px!important;} 
.emoji-egg{background-position:-19px -460px!important;} 
.emoji-bread{background-position:-40px -460px!important;} 
.emoji-doughnut{background-position:-61px -460px!important;} 
.emoji-custard{background-position:-82px -460px!important;} 
.emoji-icecream{background-position:-103px -460px!important;} 
.emoji-ice_cream{background-position:-124px -460px!important;} 
.emoji-shaved_ice{background-position:-145px -460px!important;} 
.emoji-birthday{background-position:-166px -460px!important;} 
.emoji-cake{background-position:2px -481px!important;} 
.emoji-cookie{background-position:-19px -481px!important;} 
.emoji-chocolate_bar{background-position:-40px -481px!important;} 
.emoji-candy{background-position:-61px -481px!important;} 
.emoji-lollipop{background-position:-82px -481px!important;} 
.emoji-honey_pot{background-position:-103px -481px!important;} 
.emoji-apple{background-position:-124px -481px!important;} 
.emoji-green_apple{background-position:-145px -481px!important;} 
.emoji-tangerine{background-position:-166px -481px!important;} 
.emoji-lemon{background-position:2px -502px!important;} 
.emoji-cherries{background-position:-19px -502px!important;} 
.emoji-grapes{background-position:-40px -502px!important;} 
.emoji-watermelon{background-position:-61px -502px!important;} 
.emoji-strawberry{background-position:-82px -502px!important;} 
.emoji-peach{background-position:-103px -502px!important;} 
.emoji-melon{background-position:-124px -502px!important;} 
.emoji-banana{background-position:-145px -502px!important;} 
.emoji-pear{background-position:-166px -502px!important;} 
.emoji-pineapple{background-position:2px -523px!important;} 
.emoji-sweet_potato{background-position:-19px -523px!important;} 
.emoji-eggplant{background-position:-40px -523px!important;} 
.emoji-tomato{background-position:-61px -523px!important;} 
.emoji-corn{background-position:-82px -523px!important;} 

    /*Category 3*/
.emoji-house{background-position:2px 2px!important;} 
.emoji-house_with_garden{background-position:-19px 2px!important;} 
.emoji-school{background-position:-40px 2px!important;} 
.emoji-office{background-position:-61px 2px!important;} 
.emoji-post_office{background-position:-82px 2px!important;} 
.emoji-hospital{background-position:-103px 2px!important;} 
.emoji-bank{background-position:-124px 2px!important;} 
.emoji-convenience_store{background-position:-145px 2px!important;} 
.emoji-love_hotel{background-position:-166px 2px!important;} 
.emoji-hotel{background-position:2px -19px!important;} 
.emoji-wedding{background-position:-19px -19px!important;} 
.emoji-church{background-position:-40px -19px!important;} 
.emoji-department_store{background-position:-61px -19px!important;} 
.emoji-european_post_office{background-position:-82px -19px!important;} 
.emoji-city_sunrise{background-position:-103px -19px!important;} 
.emoji-city_sunset{background-position:-124px -19px!important;} 
.emoji-japanese_castle{background-position:-145px -19px!important;} 
.emoji-european_castle{background-position:-166px -19px!important;} 
.emoji-tent{background-position:2px -40px!important;} 
.emoji-factory{background-position:-19px -40px!important;} 
.emoji-tokyo_tower{background-position:-40px -40px!important;} 
.emoji-japan{background-position:-61px -40px!important;} 
.emoji-mount_fuji{background-position:-82px -40px!important;} 
.emoji-sunrise_over_mountains{background-position:-103px -40px!important;} 
.emoji-sunrise{background-position:-124px -40px!important;} 
.emoji-night_with_stars{background-position:-145px -40px!important;} 
.emoji-statue_of_liberty{background-position:-166px -40px!important;} 
.emoji-bridge_at_night{background-position:2px -61px!important;} 
.emoji-carousel_horse{background-position:-19px -61px!important;} 
.emoji-ferris_wheel{background-position:-40px -61px!important;} 
.emoji-fountain{background-position:-61px -61px!important;} 
.emoji-roller_coaster{background-position:-82px -61px!important;} 
.emoji-ship{background-position:-103px -61px!important;} 
.emoji-boat{background-position:-124px -61px!important;} 
.emoji-speedboat{background-position:-145px -61px!important;} 
.emoji-rowboat{background-position:-166px -61px!important;} 
.emoji-anchor{background-position:2px -82px!important;} 
.emoji-rocket{background-position:-19px -82px!important;} 
.emoji-airplane{background-position:-40px -82px!important;} 
.emoji-seat{background-position:-61px -82px!important;} 
.emoji-helicopter{background-position:-82px -82px!important;} 
.emoji-steam_locomotive{background-position:-103px -82px!important;} 
.emoji-tram{background-position:-124px -82px!important;} 
.emoji-station{background-position:-145px -82px!important;} 
.emoji-mountain_railway{background-position:-166px -82px!important;} 
.emoji-train2{background-position:2px -103px!important;} 
.emoji-bullettrain_side{background-position:-19px -103px!important;} 
.emoji-bullettrain_front{background-position:-40px -103px!important;} 
.emoji-light_rail{background-position:-61px -103px!important;} 
.emoji-metro{background-position:-82px -103px!important;} 
.emoji-monorail{background-position:-103px -103px!important;} 
.emoji-railway_car{background-position:-124px -103px!important;} 
.emoji-train{background-position:-145px -103px!important;} 
.emoji-trolleybus{background-position:-166px -103px!important;} 
.emoji-bus{background-position:2px -124px!important;} 
.emoji-oncoming_bus{background-position:-19px -124px!important;} 
.emoji-blue_car{background-position:-40px -124px!important;} 
.emoji-oncoming_automobile{background-position:-61px -124px!important;} 
.emoji-car{background-position:-82px -124px!important;} 
.emoji-taxi{background-position:-103px -124px!important;} 
.emoji-oncoming_taxi{background-position:-124px -124px!important;} 
.emoji-articulated_lorry{background-position:-145px -124px!important;} 
.emoji-truck{background-position:-166px -124px!important;} 
.emoji-rotating_light{background-position:2px -145px!important;} 
.emoji-police_car{background-position:-19px -145px!important;} 
.emoji-oncoming_police_car{background-position:-40px -145px!important;} 
.emoji-fire_engine{background-position:-61px -145px!important;} 
.emoji-ambulance{background-position:-82px -145px!important;} 
.emoji-minibus{background-position:-103px -145px!important;} 
.emoji-bike{background-position:-124px -145px!important;} 
.emoji-aerial_tramway{background-position:-145px -145px!important;} 
.emoji-suspension_railway{background-position:-166px -145px!important;} 
.emoji-mountain_cableway{background-position:2px -166px!important;} 
.emoji-tractor{background-position:-19px -166px!important;} 
.emoji-barber{background-position:-40px -166px!important;} 
.emoji-busstop{background-position:-61px -166px!important;} 
.emoji-ticket{background-position:-82px -166px!important;} 
.emoji-vertical_traffic_light{background-position:-103px -166px!important;} 
.emoji-traffic_light{background-position:-124px -166px!important;} 
.emoji-warning{background-position:-145px -166px!important;} 
.emoji-construction{background-position:-166px -166px!important;} 
.emoji-beginner{background-position:2px -187px!important;} 
.emoji-fuelpump{background-position:-19px -187px!important;} 
.emoji-izakaya_lantern{background-position:-40px -187px!important;} 
.emoji-slot_machine{background-position:-61px -187px!important;} 
.emoji-hotsprings{background-position:-82px -187px!important;} 
.emoji-moyai{background-position:-103px -187px!important;} 
.emoji-circus_tent{background-position:-124px -187px!important;} 
.emoji-performing_arts{background-position:-145px -187px!important;} 
.emoji-round_pushpin{background-position:-166px -187px!important;} 
.emoji-triangular_flag_on_post{background-position:2px -208px!important;} 
.emoji-jp{background-position:-19px -208px!important;} 
.emoji-kr{background-position:-40px -208px!important;} 
.emoji-de{background-position:-61px -208px!important;} 
.emoji-cn{background-position:-82px -208px!important;} 
.emoji-us{background-position:-103px -208px!important;} 
.emoji-fr{background-position:-124px -208px!important;} 
.emoji-es{background-position:-145px -208px!important;} 
.emoji-it{background-position:-166px -208px!important;} 
.emoji-ru{background-position:2px -229px!important;} 
.emoji-gb{background-position:-19px -229px!important;} 

    /*Category 4*/
.emoji-one{background-position:2px 2px!important;} 
.emoji-two{background-position:-19px 2px!important;} 
.emoji-three{background-position:-40px 2px!important;} 
.emoji-four{background-position:-61px 2px!important;} 
.emoji-five{background-position:-82px 2px!important;} 
.emoji-six{background-position:-103px 2px!important;} 
.emoji-seven{background-position:-124px 2px!important;} 
.emoji-eight{background-position:-145px 2px!important;} 
.emoji-nine{background-position:-166px 2px!important;} 
.emoji-zero{background-position:2px -19px!important;} 
.emoji-keycap_ten{background-position:-19px -19px!important;} 
.emoji-1234{background-position:-40px -19px!important;} 
.emoji-hash{background-position:-61px -19px!important;} 
.emoji-symbols{background-position:-82px -19px!important;} 
.emoji-arrow_up{background-position:-103px -19px!important;} 
.emoji-arrow_down{background-position:-124px -19px!important;} 
.emoji-arrow_left{background-position:-145px -19px!important;} 
.emoji-arrow_right{background-position:-166px -19px!important;} 
.emoji-capital_abcd{background-position:2px -40px!important;} 
.emoji-abcd{background-position:-19px -40px!important;} 
.emoji-abc{background-position:-40px -40px!important;} 
.emoji-arrow_upper_right{background-position:-61px -40px!important;} 
.emoji-arrow_upper_left{background-position:-82px -40px!important;} 
.emoji-arrow_lower_right{background-position:-103px -40px!important;} 
.emoji-arrow_lower_left{background-position:-124px -40px!important;} 
.emoji-left_right_arrow{background-position:-145px -40px!important;} 
.emoji-arrow_up_down{background-position:-166px -40px!important;} 
.emoji-arrows_counterclockwise{background-position:2px -61px!important;} 
.emoji-arrow_backward{background-position:-19px -61px!important;} 
.emoji-arrow_forward{background-position:-40px -61px!important;} 
.emoji-arrow_up_small{background-position:-61px -61px!important;} 
.emoji-arrow_down_small{background-position:-82px -61px!important;} 
.emoji-leftwards_arrow_with_hook{background-position:-103px -61px!important;} 
.emoji-arrow_right_hook{background-position:-124px -61px!important;} 
.emoji-information_source{background-position:-145px -61px!important;} 
.emoji-rewind{background-position:-166px -61px!important;} 
.emoji-fast_forward{background-position:2px -82px!important;} 
.emoji-arrow_double_up{background-position:-19px -82px!important;} 
.emoji-arrow_double_down{background-position:-40px -82px!important;} 
.emoji-arrow_heading_down{background-position:-61px -82px!important;} 
.emoji-arrow_heading_up{background-position:-82px -82px!important;} 
.emoji-ok{background-position:-103px -82px!important;} 
.emoji-twisted_rightwards_arrows{background-position:-124px -82px!important;} 
.emoji-repeat{background-position:-145px -82px!important;} 
.emoji-repeat_one{background-position:-166px -82px!important;} 
.emoji-new{background-position:2px -103px!important;} 
.emoji-up{background-position:-19px -103px!important;} 
.emoji-cool{background-position:-40px -103px!important;} 
.emoji-free{background-position:-61px -103px!important;} 
.emoji-ng{background-position:-82px -103px!important;} 
.emoji-signal_strength{background-position:-103px -103px!important;} 
.emoji-cinema{background-position:-124px -103px!important;} 
.emoji-koko{background-position:-145px -103px!important;} 
.emoji-u6307{background-position:-166px -103px!important;} 
.emoji-u7a7a{background-position:2px -124px!important;} 
.emoji-u6e80{background-position:-19px -124px!important;} 
.emoji-u5408{background-position:-40px -124px!important;} 
.emoji-u7981{background-position:-61px -124px!important;} 
.emoji-ideograph_advantage{background-position:-82px -124px!important;} 
.emoji-u5272{background-position:-103px -124px!important;} 
.emoji-u55b6{background-position:-124px -124px!important;} 
.emoji-u6709{background-position:-145px -124px!important;} 
.emoji-u7121{background-position:-166px -124px!important;} 
.emoji-restroom{background-position:2px -145px!important;} 
.emoji-mens{background-position:-19px -145px!important;} 
.emoji-womens{background-position:-40px -145px!important;} 
.emoji-baby_symbol{background-position:-61px -145px!important;} 
.emoji-wc{background-position:-82px -145px!important;} 
.emoji-potable_water{background-position:-103px -145px!important;} 
.emoji-put_litter_in_its_place{background-position:-124px -145px!important;} 
.emoji-parking{background-position:-145px -145px!important;} 
.emoji-wheelchair{background-position:-166px -145px!important;} 
.emoji-no_smoking{background-position:2px -166px!important;} 
.emoji-u6708{background-position:-19px -166px!important;} 
.emoji-u7533{background-position:-40px -166px!important;} 
.emoji-sa{background-position:-61px -166px!important;} 
.emoji-m{background-position:-82px -166px!important;} 
.emoji-passport_control{background-position:-103px -166px!important;} 
.emoji-baggage_claim{background-position:-124px -166px!important;} 
.emoji-left_luggage{background-position:-145px -166px!important;} 
.emoji-customs{background-position:-166px -166px!important;} 
.emoji-accept{background-position:2px -187px!important;} 
.emoji-secret{background-position:-19px -187px!important;} 
.emoji-congratulations{background-position:-40px -187px!important;} 
.emoji-cl{background-position:-61px -187px!important;} 
.emoji-sos{background-position:-82px -187px!important;} 
.emoji-id{background-position:-103px -187px!important;} 
.emoji-no_entry_sign{background-position:-124px -187px!important;} 
.emoji-underage{background-position:-145px -187px!important;} 
.emoji-no_mobile_phones{background-position:-166px -187px!important;} 
.emoji-do_not_litter{background-position:2px -208px!important;} 
.emoji-non-potable_water{background-position:-19px -208px!important;} 
.emoji-no_bicycles{background-position:-40px -208px!important;} 
.emoji-no_pedestrians{background-position:-61px -208px!important;} 
.emoji-children_crossing{background-position:-82px -208px!important;} 
.emoji-no_entry{background-position:-103px -208px!important;} 
.emoji-eight_spoked_asterisk{background-position:-124px -208px!important;} 
.emoji-sparkle{background-position:-145px -208px!important;} 
.emoji-negative_squared_cross_mark{background-position:-166px -208px!important;} 
.emoji-white_check_mark{background-position:2px -229px!important;} 
.emoji-eight_pointed_black_star{background-position:-19px -229px!important;} 
.emoji-heart_decoration{background-position:-40px -229px!important;} 
.emoji-vs{background-position:-61px -229px!important;} 
.emoji-vibration_mode{background-position:-82px -229px!important;} 
.emoji-mobile_phone_off{background-position:-103px -229px!important;} 
.emoji-a{background-position:-124px -229px!important;} 
.emoji-b{background-position:-145px -229px!important;} 
.emoji-ab{background-position:-166px -229px!important;} 
.emoji-o2{background-position:2px -250px!important;} 
.emoji-diamond_shape_with_a_dot_inside{background-position:-19px -250px!important;} 
.emoji-loop{background-position:-40px -250px!important;} 
.emoji-recycle{background-position:-61px -250px!important;} 
.emoji-aries{background-position:-82px -250px!important;} 
.emoji-taurus{background-position:-103px -250px!important;} 
.emoji-gemini{background-position:-124px -250px!important;} 
.emoji-cancer{background-position:-145px -250px!important;} 
.emoji-leo{background-position:-166px -250px!important;} 
.emoji-virgo{background-position:2px -271px!important;} 
.emoji-libra{background-position:-19px -271px!important;} 
.emoji-scorpius{background-position:-40px -271px!important;} 
.emoji-sagittarius{background-position:-61px -271px!important;} 
.emoji-capricorn{background-position:-82px -271px!important;} 
.emoji-aquarius{background-position:-103px -271px!important;} 
.emoji-pisces{background-position:-124px -271px!important;} 
.emoji-ophiuchus{background-position:-145px -271px!important;} 
.emoji-six_pointed_star{background-position:-166px -271px!important;} 
.emoji-atm{background-position:2px -292px!important;} 
.emoji-chart{background-position:-19px -292px!important;} 
.emoji-heavy_dollar_sign{background-position:-40px -292px!important;} 
.emoji-currency_exchange{background-position:-61px -292px!important;} 
.emoji-copyright{background-position:-82px -292px!important;} 
.emoji-registered{background-position:-103px -292px!important;} 
.emoji-tm{background-position:-124px -292px!important;} 
.emoji-x{background-position:-145px -292px!important;} 
.emoji-bangbang{background-position:-166px -292px!important;} 
.emoji-interrobang{background-position:2px -313px!important;} 
.emoji-exclamation{background-position:-19px -313px!important;} 
.emoji-question{background-position:-40px -313px!important;} 
.emoji-grey_exclamation{background-position:-61px -313px!important;} 
.emoji-grey_question{background-position:-82px -313px!important;} 
.emoji-o{background-position:-103px -313px!important;} 
.emoji-top{background-position:-124px -313px!important;} 
.emoji-end{background-position:-145px -313px!important;} 
.emoji-back{background-position:-166px -313px!important;} 
.emoji-on{background-position:2px -334px!important;} 
.emoji-soon{background-position:-19px -334px!important;} 
.emoji-arrows_clockwise{background-position:-40px -334px!important;} 
.emoji-clock12{background-position:-61px -334px!important;} 
.emoji-clock1230{background-position:-82px -334px!important;} 
.emoji-clock1{background-position:-103px -334px!important;} 
.emoji-clock130{background-position:-124px -334px!important;} 
.emoji-clock2{background-position:-145px -334px!important;} 
.emoji-clock230{background-position:-166px -334px!important;} 
.emoji-clock3{background-position:2px -355px!important;} 
.emoji-clock330{background-position:-19px -355px!important;} 
.emoji-clock4{background-position:-40px -355px!important;} 
.emoji-clock430{background-position:-61px -355px!important;} 
.emoji-clock5{background-position:-82px -355px!important;} 
.emoji-clock530{background-position:-103px -355px!important;} 
.emoji-clock6{background-position:-124px -355px!important;} 
.emoji-clock7{background-position:-145px -355px!important;} 
.emoji-clock8{background-position:-166px -355px!important;} 
.emoji-clock9{background-position:2px -376px!important;} 
.emoji-clock10{background-position:-19px -376px!important;} 
.emoji-clock11{background-position:-40px -376px!important;} 
.emoji-clock630{background-position:-61px -376px!important;} 
.emoji-clock730{background-position:-82px -376px!important;} 
.emoji-clock830{background-position:-103px -376px!important;} 
.emoji-clock930{background-position:-124px -376px!important;} 
.emoji-clock1030{background-position:-145px -376px!important;} 
.emoji-clock1130{background-position:-166px -376px!important;} 
.emoji-heavy_multiplication_x{background-position:2px -397px!important;} 
.emoji-heavy_plus_sign{background-position:-19px -397px!important;} 
.emoji-heavy_minus_sign{background-position:-40px -397px!important;} 
.emoji-heavy_division_sign{background-position:-61px -397px!important;} 
.emoji-spades{background-position:-82px -397px!important;} 
.emoji-hearts{background-position:-103px -397px!important;} 
.emoji-clubs{background-position:-124px -397px!important;} 
.emoji-diamonds{background-position:-145px -397px!important;} 
.emoji-white_flower{background-position:-166px -397px!important;} 
.emoji-100{background-position:2px -418px!important;} 
.emoji-heavy_check_mark{background-position:-19px -418px!important;} 
.emoji-ballot_box_with_check{background-position:-40px -418px!important;} 
.emoji-radio_button{background-position:-61px -418px!important;} 
.emoji-link{background-position:-82px -418px!important;}
.emoji-curly_loop{background-position:-103px -418px!important;}
.emoji-wavy_dash{background-position:-124px -418px!important;}
.emoji-part_alternation_mark{background-position:-145px -418px!important;}
.emoji-trident{background-position:-166px -418px!important;}
.emoji-black_medium_square{background-position:2px -439px!important;}
.emoji-white_medium_square{background-position:-19px -439px!important;}
.emoji-black_medium_small_square{background-position:-40px -439px!important;}
.emoji-white_medium_small_square{background-position:-61px -439px!important;}
.emoji-black_small_square{background-position:-82px -439px!important;}
.emoji-white_small_square{background-position:-103px -439px!important;}
.emoji-small_red_triangle{background-position:-124px -439px!important;}
.emoji-black_square_button{background-position:-145px -439px!important;}
.emoji-white_square_button{background-position:-166px -439px!important;}
.emoji-black_circle{background-position:2px -460px!important;}
.emoji-white_circle{background-position:-19px -460px!important;}
.emoji-red_circle{background-position:-40px -460px!important;}
.emoji-large_blue_circle{background-position:-61px -460px!important;}
.emoji-small_red_triangle_down{background-position:-82px -460px!important;}
.emoji-white_large_square{background-position:-103px -460px!important;}
.emoji-black_large_square{background-position:-124px -460px!important;}
.emoji-large_orange_diamond{background-position:-145px -460px!important;}
.emoji-large_blue_diamond{background-position:-166px -460px!important;} 
.emoji-small_orange_diamond{background-position:2px -481px!important;} 
.emoji-small_blue_diamond{background-position:-19px -481px!important;}
                        </css>
        ' Value concatenates every text node inside the element, which here is the whole
        ' stylesheet. That includes the line break and indentation right after "<css>" and before
        ' "</css>", which CSS ignores. Only the text is returned, not the "<css>" wrapper tags.
        Return css.Value
    End Function
End Class
