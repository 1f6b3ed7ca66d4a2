Partial Public NotInheritable Class WallApiHtml
	''' <summary>
	''' Returns the wall page's whole stylesheet as one string: light and dark themes, the
	''' narrow docked panel and the wide popped-out window with its side box. It takes no input
	''' and has no state or failure path. Any class, id or view name used here has to match the
	''' markup and the script that build the page.
	''' </summary>
	Private Shared Function GetCSS() As String
		' The markup and script steer this whole sheet by toggling classes, not by inline styles.
		' Body classes select page-wide states: dark-theme swaps colours, v-alt swaps the main
		' feed for the second feed, v-user adds the profile header, and standalone drops the
		' docked left-padding trim. Most overlays and lists use a shared "on" class: without it
		' the element keeps display none, and with it the element becomes block or inline-block.
		' Renaming a class in the script without changing it here leaves that element hidden or
		' unstyled, with no error anywhere.
		Dim x = <css><![CDATA[
html,body{margin:0;padding:0;height:100%;overflow:hidden}
body{font-family:"Segoe UI","Segoe UI Emoji","Segoe UI Symbol",Tahoma,Arial,sans-serif;font-size:13px;line-height:1.4;color:#1f2329;background-color:#f3f4f7;-ms-user-select:text}
button,input,textarea{font-family:inherit;font-size:13px;color:inherit}
a{color:#1A88CE;text-decoration:none;cursor:pointer}
a:hover{text-decoration:underline}
.muted{color:#6b7079}
.hsp{-ms-flex:1 1 auto;flex:1 1 auto}
body.dark-theme{color:#e2e4e8}
body.dark-theme a{color:#4BA5FF}
body.dark-theme a.cmn, body.dark-theme a.fchip, body.dark-theme .pname a.un, body.dark-theme .paw .awu a, body.dark-theme .pstats a.st{color:inherit}
body.dark-theme .muted{color:#9ba0a8}

/* round icon buttons */
.ibtn{display:inline-block;width:30px;height:30px;border-radius:15px;border:0;padding:0;margin:0;background-color:transparent;cursor:pointer;vertical-align:middle;line-height:0;outline:0;-ms-flex:none;flex:none}
.ibtn .ic{width:16px;height:16px}
.ibtn:hover, .ibtn.eon{background-color:#eef1f5}
.ibtn:focus{box-shadow:0 0 0 2px rgba(26,136,206,.35)}
body.dark-theme .ibtn:hover, body.dark-theme .ibtn.eon{background-color:rgba(255,255,255,.08)}

/* buttons - the Option B pill skin, written out because this page has no bootstrap */
.wl-btn{display:inline-block;border:1px solid transparent;border-radius:16px;padding:6px 20px;font-size:12px;line-height:1.5;font-weight:600;cursor:pointer;outline:0;white-space:nowrap;vertical-align:middle}
.wl-btn.pri{background-color:#1A88CE;border-color:#1A88CE;color:#fff}
.wl-btn.pri:hover{background-color:#1477b6;border-color:#1477b6}
.wl-btn.pri:active{background-color:#10689e;border-color:#10689e}
.wl-btn.sec{background-color:#f4f5f8;border-color:#e2e4ea;color:#6b7079;font-weight:400}
.wl-btn.sec:hover{border-color:#1A88CE;color:#3b4049}
.wl-btn.sec:active{background-color:#e9ebf0}
.wl-btn.dng{background-color:#dc3545;border-color:#dc3545;color:#fff}
.wl-btn.dng:hover{background-color:#c82333;border-color:#c82333}
.wl-btn:focus{box-shadow:0 0 0 2px rgba(26,136,206,.35)}
.wl-btn.dng:focus{box-shadow:0 0 0 2px rgba(220,53,69,.35)}
.wl-btn[disabled]{opacity:.5;cursor:default}
.wl-btn + .wl-btn{margin-left:8px}

/* inputs */
.inp{display:block;width:100%;box-sizing:border-box;height:34px;border:1px solid #dfe3e9;border-radius:8px;background-color:#fff;padding:0 12px;outline:0;color:#1f2329}
.inp:focus{border-color:#1A88CE;box-shadow:0 0 0 2px rgba(26,136,206,.16)}
.inp.ta{height:auto;min-height:72px;padding:8px 12px;resize:none;overflow:auto;line-height:1.45}
.inp:-ms-input-placeholder{color:#9aa0a8}
.inp::placeholder{color:#9aa0a8}
body.dark-theme .inp{border-color:rgba(255,255,255,.12)}
body.dark-theme .inp:focus{border-color:#1A88CE;box-shadow:0 0 0 2px rgba(26,136,206,.25)}
body.dark-theme .inp:-ms-input-placeholder{color:#6f747c}
body.dark-theme .inp::placeholder{color:#6f747c}

/* switch (Windows 11 style, same as the workflow list) */
.tg{position:relative;display:inline-block;width:36px;height:18px;margin:0 10px 0 0;vertical-align:middle;cursor:pointer;-ms-flex:none;flex:none}
.tg input{position:absolute;left:0;top:0;width:100%;height:100%;margin:0;padding:0;opacity:0;cursor:pointer;z-index:1}
.tg .tk{position:absolute;left:0;top:0;width:36px;height:18px;box-sizing:border-box;border-radius:9px;border:1px solid #6b7079;background-color:transparent}
.tg .tk:after{content:'';position:absolute;left:3px;top:3px;width:10px;height:10px;border-radius:5px;background-color:#5c6169}
.tg input:checked + .tk{background-color:#1A88CE;border-color:#1A88CE}
.tg input:checked + .tk:after{left:21px;background-color:#fff}
body.dark-theme .tg .tk{border-color:#9aa0a8}
body.dark-theme .tg .tk:after{background-color:#c9cdd4}
body.dark-theme .tg input:checked + .tk:after{background-color:#fff}

/* header */
#wl-head{position:fixed;top:0;left:0;right:0;height:52px;background-color:#fff;border-bottom:1px solid #e6e8ec;z-index:20}
body.dark-theme #wl-head{border-bottom-color:rgba(255,255,255,.08)}
#wl-head .hin{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;height:52px;padding:0 10px 0 16px}
#wl-head .ibtn{margin-left:4px}
#wl-back{display:none;margin:0 6px 0 -6px}
body.v-alt #wl-back{display:inline-block}
.htitle .ht{font-size:17px;font-weight:600}
body.v-alt .htitle{display:none}
.huser{display:none;min-width:0;-ms-flex-align:center;align-items:center}
body.v-alt .huser{display:-ms-flexbox;display:flex}
.huser .hn{font-size:15px;font-weight:600;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.huser .hd{font-size:12px;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.huser .htx{min-width:0;margin-left:10px}
.bellw{position:relative;display:inline-block;line-height:0}
.bdg{display:none;position:absolute;right:-1px;top:1px;min-width:16px;height:16px;padding:0 4px;box-sizing:border-box;border-radius:8px;background-color:#e5484d;color:#fff;font-size:10px;font-weight:700;line-height:16px;text-align:center;pointer-events:none}
.bdg.on{display:block}

/* scroller + column */
#wl-scroll{position:fixed;top:53px;left:0;right:0;bottom:0;overflow-y:auto;overflow-x:hidden}
.wl-col{max-width:640px;margin:0 auto;padding:14px 16px 28px}
/* docked: the main window's 5px splitter sits left of the page in the same colour, so 4px less here evens the two gaps */
body:not(.standalone) .wl-col{padding-left:12px}
/* a clear edge, a soft shadow and 20px between boxes, so each post's box stands out (option C, both themes) */
.wl-card{background-color:#fff;border:1px solid #d5d9e0;border-radius:10px;margin-bottom:20px;box-shadow:0 3px 12px rgba(16,24,40,.10)}
body.dark-theme .wl-card{background-color:rgba(255,255,255,.035);border-color:rgba(255,255,255,.18);box-shadow:0 3px 12px rgba(0,0,0,.5)}
/* announcements in a soft green (option B), awards in a matching soft yellow */
.wl-post.t-A{background-color:#EEF9E2;border-color:#C6E3A4}
body.dark-theme .wl-post.t-A{background-color:rgba(130,205,80,.09);border-color:rgba(130,205,80,.4)}
.wl-post.t-W{background-color:#FFFBD6;border-color:#EADF8E}
body.dark-theme .wl-post.t-W{background-color:rgba(240,220,60,.09);border-color:rgba(240,220,60,.4)}
/* light theme: the grey surfaces inside those posts (award banner, comment bubbles, button hover, dividers, edges)
   take the post's own tint; the :not() parts keep the blue focus / hover edge and the done Acknowledge */
body:not(.dark-theme) .wl-post.t-W .paw, body:not(.dark-theme) .wl-post.t-W .cmbub, body:not(.dark-theme) .wl-post.t-W .act:not(.done):hover, body:not(.dark-theme) .wl-post.t-W .pgi{background-color:#FFF2B3}
body:not(.dark-theme) .wl-post.t-W .pacts, body:not(.dark-theme) .wl-post.t-W .pcms{border-top-color:#F1E6A6}
body:not(.dark-theme) .wl-post.t-W .fchip:not(:hover), body:not(.dark-theme) .wl-post.t-W .cmin:not(.foc){border-color:#EADF8E}
body:not(.dark-theme) .wl-post.t-A .cmbub, body:not(.dark-theme) .wl-post.t-A .act:not(.done):hover, body:not(.dark-theme) .wl-post.t-A .pgi{background-color:#DDF1C8}
body:not(.dark-theme) .wl-post.t-A .pacts, body:not(.dark-theme) .wl-post.t-A .pcms{border-top-color:#D6EBBF}
body:not(.dark-theme) .wl-post.t-A .fchip:not(:hover), body:not(.dark-theme) .wl-post.t-A .cmin:not(.foc){border-color:#C6E3A4}
/* dark theme: the template's flat grey input box reads as a patch on those posts, so the comment box is a darker
   inset of the post's own tint with a tinted edge */
body.dark-theme .wl-post.t-W .cmin, body.dark-theme .wl-post.t-A .cmin{background-color:rgba(0,0,0,.22)}
body.dark-theme .wl-post.t-W .cmin:not(.foc){border-color:rgba(240,220,60,.3)}
body.dark-theme .wl-post.t-A .cmin:not(.foc){border-color:rgba(130,205,80,.3)}

/* avatars: the letter disc stays under the photo, so a photo that fails to load leaves the letter */
.av{position:relative;display:inline-block;overflow:hidden;border-radius:50%;color:#fff;font-weight:600;text-align:center;vertical-align:middle;cursor:pointer;-ms-flex:none;flex:none}
.av img{position:absolute;left:0;top:0;width:100%;height:100%;border:0}
.av.s40{width:40px;height:40px;line-height:40px;font-size:15px}
.av.s38{width:38px;height:38px;line-height:38px;font-size:14px}
.av.s32{width:32px;height:32px;line-height:32px;font-size:12px}
.av.s28{width:28px;height:28px;line-height:28px;font-size:11px}
.av.s22{width:22px;height:22px;line-height:22px;font-size:10px}

/* composer */
.cbar{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;padding:12px 12px 12px 14px;cursor:text}
.cfake{-ms-flex:1 1 auto;flex:1 1 auto;margin:0 8px 0 10px;height:36px;line-height:36px;padding:0 14px;border-radius:18px;background-color:#f1f3f6;color:#8a8f99;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.cbar:hover .cfake{background-color:#eaedf2}
body.dark-theme .cfake{background-color:rgba(255,255,255,.06);color:#8d929b}
body.dark-theme .cbar:hover .cfake{background-color:rgba(255,255,255,.09)}
.cform{display:none;padding:12px 14px 12px}
#wl-comp.open .cbar{display:none}
#wl-comp.open .cform{display:block}
.ctabs{margin:0 0 12px;white-space:nowrap;overflow:hidden}
.ctab{display:inline-block;height:28px;line-height:28px;padding:0 12px 0 10px;margin-right:6px;border-radius:14px;border:1px solid #e2e4ea;color:#4a505a;cursor:pointer;font-size:12.5px}
.ctab .ic{width:14px;height:14px;margin:-2px 6px 0 0}
.ctab:hover{border-color:#1A88CE}
.ctab.on{background-color:#e8f2fd;border-color:#1A88CE;color:#10609e;font-weight:600}
body.dark-theme .ctab{border-color:rgba(255,255,255,.12);color:#c3c7ce}
body.dark-theme .ctab.on{background-color:rgba(26,136,206,.18);border-color:#1A88CE;color:#72bdf5}
#wl-subj{margin-bottom:8px;font-weight:600}
.csec{display:none;margin-bottom:10px}
#wl-comp.t-W .cs-W, #wl-comp.t-P .cs-P, #wl-comp.t-A .cs-A{display:block}
#wl-comp.t-P .cs-P, #wl-comp.t-A .cs-A{margin:10px 0 0}
.clabel{font-size:11px;font-weight:600;letter-spacing:.04em;text-transform:uppercase;color:#8a8f99;margin:0 0 6px}
body.dark-theme .clabel{color:#8d929b}
.ctog{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;margin-top:8px;font-size:12.5px}
.lnk{display:inline-block;margin:2px 0 4px;font-size:12.5px;font-weight:600}
.lnk .ic{width:12px;height:12px;margin:-2px 5px 0 0}
.ansrow{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;margin-bottom:6px}
.ansrow .inp{height:32px}
.ansrow .ibtn{margin-left:4px}
.cfiles{margin-top:8px}
.cfile{position:relative;display:inline-block;vertical-align:top;margin:0 8px 8px 0}
.cfile .th{display:block;width:72px;height:72px;border-radius:8px;background-color:#eceff3;background-size:cover;background-position:center center;background-repeat:no-repeat}
.cfile .fc{display:block;max-width:200px;height:34px;line-height:34px;padding:0 30px 0 10px;border-radius:8px;background-color:#f1f3f6;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;font-size:12px}
.cfile .fc .ic{margin:-2px 6px 0 0}
body.dark-theme .cfile .th, body.dark-theme .cfile .fc{background-color:rgba(255,255,255,.07)}
.cfile .rm{position:absolute;right:-6px;top:-6px;width:20px;height:20px;border-radius:10px;background-color:#5c6169;cursor:pointer;line-height:0;text-align:center}
.cfile .fc + .rm{right:6px;top:7px}
.cfile .rm .ic{width:10px;height:10px;margin-top:5px}
.cerr{display:none;margin:4px 0 2px;color:#d9363e;font-size:12.5px}
.cerr.on{display:block}
body.dark-theme .cerr{color:#ff7b7f}
.cfoot{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;margin-top:10px}
.cfoot .ibtn{margin-left:-6px}
.cfoot .ibtn + .ibtn{margin-left:0}

/* award picker */
.awtiles{margin:0 0 10px;white-space:normal}
.awt{display:inline-block;width:52px;margin:0 3px 6px 0;padding:6px 0 4px;border-radius:8px;border:1px solid transparent;text-align:center;cursor:pointer;vertical-align:top}
.awt:hover{background-color:#f1f3f6}
.awt.on{border-color:#1A88CE;background-color:#e8f2fd}
body.dark-theme .awt:hover{background-color:rgba(255,255,255,.06)}
body.dark-theme .awt.on{background-color:rgba(26,136,206,.18)}
.awt .awi{width:34px;height:34px}
.awt b{display:block;margin-top:3px;font-size:11px;font-weight:400;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.awi{display:inline-block;border-radius:50%;background-repeat:no-repeat;background-position:center center;background-size:56% 56%;vertical-align:middle}
.awpick{position:relative;min-height:34px;box-sizing:border-box;padding:3px 6px;border:1px solid #dfe3e9;border-radius:8px;background-color:#fff;cursor:text;margin-bottom:10px}
body.dark-theme .awpick{border-color:rgba(255,255,255,.12)}
.awpick.foc{border-color:#1A88CE;box-shadow:0 0 0 2px rgba(26,136,206,.16)}
.awchip{display:inline-block;height:24px;line-height:24px;margin:2px 4px 2px 0;padding:0 4px 0 2px;border-radius:12px;background-color:#e8f2fd;color:#10609e;font-size:12px;vertical-align:middle;white-space:nowrap}
.awchip .av{margin:-2px 5px 0 0}
.awchip .x{display:inline-block;width:16px;height:16px;margin:-2px 0 0 2px;vertical-align:middle;cursor:pointer;border-radius:8px}
.awchip .x:hover{background-color:rgba(16,96,158,.15)}
body.dark-theme .awchip{background-color:rgba(26,136,206,.18);color:#72bdf5}
.awq{border:0;outline:0;background:transparent;height:26px;min-width:120px;padding:0 4px;vertical-align:middle}
.wl-sugg{display:none;position:absolute;left:-1px;right:-1px;top:100%;margin-top:4px;max-height:220px;overflow-y:auto;background-color:#fff;border:1px solid #e2e4ea;border-radius:8px;box-shadow:0 6px 18px rgba(16,24,40,.12);z-index:40}
.wl-sugg.on{display:block}
.wl-sugg ~ .slim-rail{z-index:41}
body.dark-theme .wl-sugg{border-color:rgba(255,255,255,.12);box-shadow:0 6px 18px rgba(0,0,0,.4)}
.sg{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;padding:6px 10px;cursor:pointer}
.sg .sgt{min-width:0;margin-left:8px}
.sg .sgn{white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.sg .sgd{font-size:11.5px;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.sg.on, .sg:hover{background-color:#f1f3f6}
body.dark-theme .sg.on, body.dark-theme .sg:hover{background-color:rgba(255,255,255,.07)}
.sgnone{padding:8px 12px}

/* posts */
.wl-post{padding:14px 16px 4px}
.ph{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center}
.pmeta{-ms-flex:1 1 auto;flex:1 1 auto;width:0;min-width:0;margin-left:10px}
/* the tag drops under the name when both do not fit (4px apart - the -4px here keeps one line where it was);
   a long name alone ends in an ellipsis */
.pname{overflow:hidden;margin-top:-4px}
.pname a.un, .pname .chip{margin-top:4px}
.pname a.un{display:inline-block;max-width:100%;margin-right:6px;overflow:hidden;white-space:nowrap;text-overflow:ellipsis;vertical-align:top;line-height:20px;color:inherit;font-weight:600;font-size:13.5px}
.ptime{font-size:12px}
.chip{display:inline-block;height:20px;line-height:20px;padding:0 8px 0 6px;border-radius:10px;font-size:11px;font-weight:600;white-space:nowrap;vertical-align:top}
.chip .ic{width:11px;height:11px;margin:-2px 4px 0 0}
.chip.c-A{background-color:#fbf0d8;color:#8f6200}
.chip.c-P{background-color:#efeafb;color:#6a48b8}
.chip.c-W{background-color:#e4f5ea;color:#1d7a3f}
body.dark-theme .chip.c-A{background-color:rgba(224,165,43,.16);color:#f0c25e}
body.dark-theme .chip.c-P{background-color:rgba(140,108,214,.2);color:#bba6f2}
body.dark-theme .chip.c-W{background-color:rgba(47,170,85,.17);color:#72d39b}
.pdel{visibility:hidden}
.wl-post:hover .pdel{visibility:visible}
.pdel:hover{background-color:#fdecec}
body.dark-theme .pdel:hover{background-color:rgba(229,72,77,.16)}
.psub{margin:10px 0 0;font-size:15px;font-weight:600;word-wrap:break-word}
.pmsg{margin:6px 0 0;word-wrap:break-word;overflow-wrap:break-word}
.psub + .pmsg{margin-top:4px}
.pmsg.clamp{max-height:142px;overflow:hidden}
.seemore{display:none;font-size:12.5px;font-weight:600}
.seemore.on{display:inline-block}
.seemore .ic{width:12px;height:12px;margin:-1px 0 0 4px}
.pmsg p{margin:0 0 6px}
.pmsg ul, .pmsg ol{margin:4px 0;padding-left:22px}
.pmsg blockquote{margin:4px 0;padding-left:10px;border-left:3px solid #dfe3e9}

/* award banner */
.paw{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;margin:12px 0 0;padding:12px 14px;border-radius:10px;background-color:#f6f8fb}
body.dark-theme .paw{background-color:rgba(255,255,255,.04)}
.paw .awi{width:52px;height:52px;-ms-flex:none;flex:none}
.paw .awx{-ms-flex:1 1 auto;flex:1 1 auto;width:0;min-width:0;margin-left:14px}
.paw .awl{font-size:12px}
.paw .awu{margin-top:2px}
/* a name too long for the banner ends in an ellipsis; the 12px between names is padding, inside that width,
   and the 1px top padding keeps the avatar (raised 2px below) inside the clipped box */
.paw .awu a{display:inline-block;max-width:100%;box-sizing:border-box;margin:3px 0 0;padding:1px 12px 0 0;overflow:hidden;text-overflow:ellipsis;white-space:nowrap;vertical-align:top;color:inherit;font-weight:600}
.paw .awu .av{margin:-2px 6px 0 0}

/* photos */
.pg{margin:10px 0 0;overflow:hidden;border-radius:10px;font-size:0;line-height:0}
.pgi{position:relative;display:inline-block;box-sizing:border-box;background-color:#eceff3;background-size:cover;background-position:center center;background-repeat:no-repeat;cursor:pointer;vertical-align:top}
body.dark-theme .pgi{background-color:rgba(255,255,255,.06)}
.pg.g1 .pgi{width:100%;height:320px}
.pg.g2 .pgi{width:50%;height:230px}
.pg.g2 .i1{border-left:2px solid transparent}
.pg.g3 .i0{width:66.6%;height:300px;border-right:2px solid transparent}
.pg.g3 .i1, .pg.g3 .i2{width:33.4%;height:150px}
.pg.g3 .i2{border-top:2px solid transparent}
.pg.g4 .pgi{width:50%;height:170px}
.pg.g4 .i1, .pg.g4 .i3{border-left:2px solid transparent}
.pg.g4 .i2, .pg.g4 .i3{border-top:2px solid transparent}
.pg .pgi{background-clip:padding-box}
.pgi .more{position:absolute;left:0;top:0;right:0;bottom:0;background-color:rgba(0,0,0,.45);color:#fff;font-size:24px;font-weight:600;line-height:170px;text-align:center}
/* one photo is shown whole at its own shape (the old page did not crop it); the picture carries the rounded corners */
.pg.g1{overflow:visible;border-radius:0}
.pgimg{display:block;max-width:100%;max-height:480px;width:auto;height:auto;border:0;border-radius:10px;cursor:pointer}
.cm .pg{margin-top:6px;max-width:260px}
.cm .pg .pgi{height:120px}
.cm .pg .pgimg{max-height:200px}
.pf{margin:10px 0 0}
.fchip{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;max-width:100%;box-sizing:border-box;margin-bottom:6px;padding:8px 10px;border:1px solid #e6e8ec;border-radius:8px;color:inherit;cursor:pointer}
.fchip:hover{border-color:#1A88CE;text-decoration:none}
body.dark-theme .fchip{border-color:rgba(255,255,255,.1)}
.fchip .ic-file{width:20px;height:20px;-ms-flex:none;flex:none}
.fchip .fn{-ms-flex:1 1 auto;flex:1 1 auto;min-width:0;margin:0 10px;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.fchip .fs{-ms-flex:none;flex:none;font-size:11.5px;margin-right:8px}
.fchip .ic-dl{-ms-flex:none;flex:none}

/* poll */
.poll{margin:12px 0 0}
.po{position:relative;display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;margin-bottom:6px;padding:8px 12px;border:1px solid #e2e4ea;border-radius:8px;cursor:pointer}
.po:hover{border-color:#1A88CE}
body.dark-theme .po{border-color:rgba(255,255,255,.12)}
.po input{position:absolute;opacity:0;left:0;top:0;width:1px;height:1px;margin:0}
.pomark{-ms-flex:none;flex:none;width:16px;height:16px;box-sizing:border-box;margin-right:10px;border:1.5px solid #8a8f99;border-radius:50%}
.po.multi .pomark{border-radius:4px}
.po input:checked + .pomark{border-color:#1A88CE;background-color:#1A88CE;box-shadow:inset 0 0 0 3px #fff}
body.dark-theme .po input:checked + .pomark{box-shadow:none}
.po.multi input:checked + .pomark{box-shadow:none}
.pot{min-width:0;word-wrap:break-word}
.pr{position:relative;margin-bottom:6px;min-height:34px;border-radius:8px;background-color:#f1f3f6;overflow:hidden}
body.dark-theme .pr{background-color:rgba(255,255,255,.06)}
.prb{position:absolute;left:0;top:0;bottom:0;background-color:#d6e8f8}
body.dark-theme .prb{background-color:rgba(26,136,206,.28)}
.pr.mine .prb{background-color:#bcdcf5}
body.dark-theme .pr.mine .prb{background-color:rgba(26,136,206,.45)}
.prt{position:relative;display:block;padding:8px 56px 8px 12px;word-wrap:break-word}
.pr.mine .prt{font-weight:600}
.prt .ic{width:14px;height:14px;margin:-2px 6px 0 0}
.prp{position:absolute;right:12px;top:8px;font-weight:600}
.pollf{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;margin:8px 0 2px;font-size:12.5px}
.pollf .wl-btn{margin-right:12px}
.pollf a{margin-left:12px}

/* counts + action row */
.pstats{display:-ms-flexbox;display:flex;-ms-flex-wrap:wrap;flex-wrap:wrap;-ms-flex-align:center;align-items:center;margin:10px 0 0;font-size:12.5px;color:#6b7079}
body.dark-theme .pstats{color:#9ba0a8}
.pstats .st{margin-right:14px;white-space:nowrap}
.pstats .st .ic{width:14px;height:14px;margin:-2px 5px 0 0}
.pstats a.st{color:inherit}
.pstats .r{margin:0 0 0 auto}
.pacts{display:-ms-flexbox;display:flex;margin:8px 0 0;padding:4px 0;border-top:1px solid #eef0f3}
body.dark-theme .pacts{border-top-color:rgba(255,255,255,.07)}
.act{-ms-flex:1 1 0px;flex:1 1 0px;height:34px;border:0;border-radius:6px;background-color:transparent;color:#5c6169;font-weight:600;font-size:12.5px;cursor:pointer;outline:0;white-space:nowrap;overflow:hidden}
.act .ic{width:16px;height:16px;margin:-3px 7px 0 0}
.act:hover{background-color:#f1f3f6}
.act.on{color:#1A88CE}
.act.ack{color:#1A88CE}
.act.ack.done{color:#1d7a3f;cursor:default}
.act.ack.done:hover{background-color:transparent}
body.dark-theme .act{color:#b4bac4}
body.dark-theme .act:hover{background-color:rgba(255,255,255,.06)}
body.dark-theme .act.on, body.dark-theme .act.ack{color:#4BA5FF}
body.dark-theme .act.ack.done{color:#72d39b}
/* narrow panel: Acknowledge gets a line of its own under Like and Comment */
@media (max-width:420px){.pacts{-ms-flex-wrap:wrap;flex-wrap:wrap}.act.ack{-ms-flex:1 1 100%;flex:1 1 100%}}

/* comments */
.pcms{border-top:1px solid #eef0f3;padding:6px 0 0}
.pcms.none{border-top:0;padding:0}
body.dark-theme .pcms{border-top-color:rgba(255,255,255,.07)}
.cmprev{display:inline-block;margin:2px 0 8px;font-size:12.5px;font-weight:600}
.cm{display:-ms-flexbox;display:flex;-ms-flex-align:start;align-items:flex-start;margin:0 0 8px}
/* IE never shrinks a flex item below its longest unbroken run (a link, a file path, a picture), so the
   comment column always gets a fixed share of the row; the bubble and file chips still fit their content */
.cmb{-ms-flex:1 1 0px;flex:1 1 0px;min-width:0;margin-left:8px;max-width:88%}
.cmb .pf{display:-ms-flexbox;display:flex;-ms-flex-direction:column;flex-direction:column;-ms-flex-align:start;align-items:flex-start}
.cmbub{display:inline-block;max-width:100%;box-sizing:border-box;padding:6px 12px 7px;border-radius:14px;background-color:#f1f3f6;word-wrap:break-word}
body.dark-theme .cmbub{background-color:rgba(255,255,255,.06)}
.cmn{display:block;color:inherit;font-weight:600;font-size:12.5px}
/* a picture inside the text (old web comments); the wrapper caps the width, the picture fits a narrow panel */
.cimgw{display:block;max-width:280px;margin:4px 0 2px}
.cimg{display:block;max-width:100%;max-height:280px;width:auto;height:auto;border:0;border-radius:8px;cursor:pointer}
.cmm{margin:3px 0 0 12px;font-size:11.5px}
.cmm a, .cmm span{margin-right:10px}
.cmm a{color:#6b7079;font-weight:600}
.cmm a.on{color:#1A88CE}
body.dark-theme .cmm a{color:#9ba0a8}
body.dark-theme .cmm a.on{color:#4BA5FF}
.cmm .ic{width:12px;height:12px;margin:-2px 3px 0 0}
/* Delete shows while the pointer is on that comment, as on the old page (keeps its space, so nothing moves) */
.cmm a.cdel{visibility:hidden}
.cm:hover .cmm a.cdel{visibility:visible}
.pcnew{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;padding:4px 0 12px}
.pcnew.off{display:none}
.cmin{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;-ms-flex:1 1 auto;flex:1 1 auto;min-width:0;margin-left:8px;padding:0 4px 0 12px;border:1px solid #dfe3e9;border-radius:17px;background-color:#fff}
.cmin.foc{border-color:#1A88CE;box-shadow:0 0 0 2px rgba(26,136,206,.16)}
body.dark-theme .cmin{border-color:rgba(255,255,255,.12)}
.cmin textarea{-ms-flex:1 1 auto;flex:1 1 auto;display:block;width:0;min-width:0;height:20px;max-height:120px;margin:6px 0;padding:0;border:0;outline:0;background:transparent;resize:none;overflow:hidden;line-height:20px}
.cmin .ibtn{width:28px;height:28px}

/* empty / error / loading / more */
#wl-state{display:none;text-align:center;padding:40px 20px 30px}
#wl-state.on{display:block}
.disc{position:relative;display:inline-block;width:64px;height:64px;border-radius:32px;background-color:#eaf3fc;line-height:0}
body.dark-theme .disc{background-color:rgba(26,136,206,.14)}
.disc .ic{position:absolute;left:18px;top:18px;width:28px;height:28px}
#wl-state h3{font-size:15px;font-weight:600;margin:14px 0 4px}
#wl-state p{font-size:12.5px;margin:0 auto 16px;max-width:360px;word-wrap:break-word}
.sk{padding:16px}
.sk i{display:block;height:10px;border-radius:5px;background-color:#eceff3;margin-bottom:10px;-ms-animation:wlpulse 1.2s ease-in-out infinite;animation:wlpulse 1.2s ease-in-out infinite}
body.dark-theme .sk i{background-color:rgba(255,255,255,.07)}
.sk .a{width:38px;height:38px;border-radius:19px;float:left;margin:0 10px 0 0}
.sk .b{width:30%;margin-top:6px}
.sk .c{width:18%}
.sk .d{clear:both;width:92%;margin-top:18px}
.sk .e{width:70%}
@keyframes wlpulse{0%{opacity:1}50%{opacity:.45}100%{opacity:1}}
#wl-more{text-align:center;min-height:20px;padding:4px 0 8px;font-size:12.5px}
.spin{display:inline-block;width:20px;height:20px;box-sizing:border-box;border:2px solid rgba(26,136,206,.2);border-top-color:#1A88CE;border-radius:50%;vertical-align:middle;-ms-animation:wlspin .75s linear infinite;animation:wlspin .75s linear infinite}
body.dark-theme .spin{border-color:rgba(75,165,255,.2);border-top-color:#4BA5FF}
@keyframes wlspin{from{-ms-transform:rotate(0deg);transform:rotate(0deg)}to{-ms-transform:rotate(360deg);transform:rotate(360deg)}}

/* profile (a user's posts) */
#wl-profile{display:none}
body.v-user #wl-profile{display:block}
body.v-alt #wl-comp{display:none}
body.v-alt #wl-feed-all{display:none}
#wl-feed-alt{display:none}
body.v-alt #wl-feed-alt{display:block}
.prof{padding:16px;display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center}
.prof .ptx{min-width:0;margin-left:14px}
.prof .pn{font-size:17px;font-weight:600}
.prof .pd{font-size:12.5px}
.prof .paws{margin-top:6px}
.prof .paws span{display:inline-block;margin:2px 10px 0 0;font-size:12px;font-weight:600;white-space:nowrap}
.prof .paws .awi{width:22px;height:22px;margin:-2px 4px 0 0}

/* new posts pill, toast, modal, notification panel */
#wl-newpill{display:none;position:fixed;top:64px;left:50%;-ms-transform:translateX(-50%);transform:translateX(-50%);height:32px;line-height:32px;padding:0 16px 0 12px;border-radius:16px;background-color:#1A88CE;color:#fff;font-size:12.5px;font-weight:600;white-space:nowrap;cursor:pointer;box-shadow:0 4px 14px rgba(16,24,40,.22);z-index:15}
#wl-newpill.on{display:block}
#wl-newpill .ic{width:14px;height:14px;margin:-2px 6px 0 0}
#wl-toast{display:none;position:fixed;bottom:18px;left:50%;-ms-transform:translateX(-50%);transform:translateX(-50%);max-width:80%;padding:9px 16px;border-radius:8px;background-color:#2b2f38;color:#fff;font-size:12.5px;box-shadow:0 4px 14px rgba(0,0,0,.25);z-index:60;word-wrap:break-word}
#wl-toast.on{display:block}
#wl-toast.err{background-color:#b42a31}
#wl-modal{display:none;position:fixed;left:0;top:0;right:0;bottom:0;background-color:rgba(16,24,40,.35);z-index:50}
#wl-modal.on{display:block}
#wl-modal .mcard{position:absolute;left:0;right:0;top:120px;margin:0 auto;width:340px;max-width:90%;box-sizing:border-box;padding:18px 20px 16px;border-radius:12px;background-color:#fff;box-shadow:0 12px 32px rgba(16,24,40,.25)}
#wl-modal .mt{font-size:15px;font-weight:600;margin-bottom:6px}
#wl-modal .mx{font-size:13px;margin-bottom:16px}
#wl-modal .mf{text-align:right}
.wl-pop{display:none;position:fixed;top:48px;right:12px;width:340px;max-width:92%;background-color:#fff;border:1px solid #e2e4ea;border-radius:10px;box-shadow:0 10px 28px rgba(16,24,40,.18);z-index:30}
.wl-pop.on{display:block}
body.dark-theme .wl-pop{border-color:rgba(255,255,255,.1);box-shadow:0 10px 28px rgba(0,0,0,.45)}
.wl-pop .nh{padding:12px 14px 8px;font-weight:600;font-size:14px}
.wl-nlist{max-height:380px;overflow-y:auto;padding:0 0 6px}
.ni{display:-ms-flexbox;display:flex;-ms-flex-align:start;align-items:flex-start;padding:8px 14px;cursor:pointer}
.ni:hover{background-color:#f1f3f6}
body.dark-theme .ni:hover{background-color:rgba(255,255,255,.06)}
.ni.un{background-color:#f2f8fe}
body.dark-theme .ni.un{background-color:rgba(26,136,206,.1)}
.ni .nx{min-width:0;margin-left:10px;font-size:12.5px;word-wrap:break-word}
.ni .ns{font-size:12px;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.ni .nt{font-size:11.5px;margin-top:1px}
.nnone{padding:14px;text-align:center}
/* who liked / acknowledged - opened from a count, like the old page's list */
#wl-people{display:none;position:fixed;left:0;top:0;right:0;bottom:0;background-color:rgba(16,24,40,.35);z-index:45}
#wl-people.on{display:block}
#wl-people .pcard{position:absolute;left:0;right:0;top:80px;margin:0 auto;width:320px;max-width:90%;border-radius:12px;background-color:#fff;box-shadow:0 12px 32px rgba(16,24,40,.25)}
body.dark-theme #wl-people .pcard{border:1px solid rgba(255,255,255,.1);box-shadow:0 12px 32px rgba(0,0,0,.5)}
.pph{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;padding:10px 8px 6px 16px}
.pph .ic{-ms-flex:none;flex:none;margin-right:8px}
.pph .ppt{font-size:15px;font-weight:600;white-space:nowrap}
.pph .ppn{margin-left:8px;font-size:12.5px}
.wl-plist{max-height:360px;overflow-y:auto;overflow-x:hidden;padding:0 0 8px}
.ppr{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;padding:7px 16px;cursor:pointer}
.ppr:hover{background-color:#f1f3f6}
body.dark-theme .ppr:hover{background-color:rgba(255,255,255,.06)}
.ppx{-ms-flex:1 1 auto;flex:1 1 auto;width:0;min-width:0;margin-left:10px}
.ppnm{font-weight:600;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.ppd{font-size:11.5px;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
.ppnone{padding:6px 16px 12px}
.cmm a.cnt{font-weight:400}
/* emoji picker - the old page's five groups and a Recent row, opened from the composer and the comment boxes.
   8 columns of 34px: 292 - 2 border - 17 padding leaves 273 */
.wl-emoji{display:none;position:fixed;left:0;top:0;width:292px;box-sizing:border-box;padding:6px 0 0;background-color:#fff;border:1px solid #e2e4ea;border-radius:10px;box-shadow:0 10px 28px rgba(16,24,40,.18);z-index:35}
.wl-emoji.on{display:block}
body.dark-theme .wl-emoji{border-color:rgba(255,255,255,.1);box-shadow:0 10px 28px rgba(0,0,0,.45)}
.emtabs{display:-ms-flexbox;display:flex;padding:0 8px}
.emt{-ms-flex:1 1 0px;flex:1 1 0px;height:30px;margin:0 1px;padding:0;border:0;border-radius:8px;background-color:transparent;cursor:pointer;line-height:0;outline:0}
.emt:hover{background-color:#f1f3f6}
.emt.on{background-color:#e8f2fd}
body.dark-theme .emt:hover{background-color:rgba(255,255,255,.06)}
body.dark-theme .emt.on{background-color:rgba(26,136,206,.18)}
.emname{margin:8px 14px 2px 15px;font-size:11px;font-weight:700;letter-spacing:.05em;text-transform:uppercase;color:#8a8f99;white-space:nowrap;overflow:hidden;text-overflow:ellipsis}
body.dark-theme .emname{color:#8d929b}
.wl-elist{height:204px;overflow-x:hidden;overflow-y:auto;padding:2px 8px 8px 9px}
.emo{display:inline-block;width:34px;height:34px;border-radius:8px;font-family:"Segoe UI Emoji","Segoe UI Symbol","Segoe UI",sans-serif;font-size:21px;line-height:34px;text-align:center;vertical-align:top;cursor:pointer;-ms-user-select:none;user-select:none}
.emo:hover{background-color:#eef1f5}
body.dark-theme .emo:hover{background-color:rgba(255,255,255,.08)}
.emnone{padding:24px 10px;text-align:center;font-size:12.5px}

/* one post found from a notification flashes once */
.wl-post.flash{-ms-animation:wlflash 1.6s ease-out 1;animation:wlflash 1.6s ease-out 1}
@keyframes wlflash{0%{box-shadow:0 0 0 3px rgba(26,136,206,.55)}100%{box-shadow:0 0 0 3px rgba(26,136,206,0)}}

/* right side box - search, menu, trends - and the favourite star: a wide window only (popped out), like the old Wall page */
#wl-side{display:none}
.sbox{padding:12px 14px}
.sh{margin:0 0 6px;font-size:11px;font-weight:700;letter-spacing:.05em;text-transform:uppercase;color:#8a8f99}
body.dark-theme .sh{color:#8d929b}
.sfind{position:relative}
.sfind .inp{padding-right:38px;border-radius:17px}
.sfind .ibtn{position:absolute;right:2px;top:2px}
.smi{display:-ms-flexbox;display:flex;-ms-flex-align:center;align-items:center;height:34px;margin:0 -6px;padding:0 8px;border-radius:8px;color:#3b4049;font-weight:600;white-space:nowrap;overflow:hidden;cursor:pointer}
.smi .ic{-ms-flex:none;flex:none;margin:0 10px 0 0}
.smi:hover{background-color:#f1f3f6}
.smi.on{background-color:#e8f3fb;color:#10609e}
body.dark-theme .smi{color:#c9ced8}
body.dark-theme .smi:hover{background-color:rgba(255,255,255,.06)}
body.dark-theme .smi.on{background-color:rgba(75,165,255,.14);color:#72bdf5}
.smi .tgh{-ms-flex:none;flex:none;width:16px;margin:0 10px 0 0;text-align:center;color:#8a8f99;font-weight:700}
.smi.on .tgh{color:inherit}
.smi .tgn{-ms-flex:1 1 auto;flex:1 1 auto;width:0;min-width:0;overflow:hidden;text-overflow:ellipsis}
.smi .tgc{-ms-flex:none;flex:none;margin-left:8px;font-size:11.5px;font-weight:400}
.snone{padding:2px 0}
.pfav{display:none;visibility:hidden}
.wl-post:hover .pfav, .pfav.on{visibility:visible}
@media (min-width:860px){
/* the feed's 4px bar sits 4px in from the scroller's right edge, so ending the scroller 2px short of the side box
   and trimming the column by 2px puts it in the middle of the 16px gap - 6px either side */
#wl-scroll{right:302px}
.wl-col{max-width:none;padding-right:14px}
#wl-side{display:block;position:fixed;top:53px;right:0;bottom:0;width:300px}
.sscroll{height:100%;box-sizing:border-box;padding:14px 16px 20px 0;overflow-x:hidden;overflow-y:auto}
#wl-newpill, #wl-toast{left:calc(50% - 150px)}
.pg{max-width:680px}
.pfav{display:inline-block}
}
]]></css>
		' Value gives the text inside the css element, which is the CDATA content without the
		' surrounding tags, so the caller gets plain CSS. That text starts and ends with the
		' line breaks around the CDATA markers, which the stylesheet ignores. Nothing here
		' reads files or runs at load time. The same fixed text comes back on every call, so
		' the result may be reused.
		Return x.Value
	End Function

End Class
