/*
 * Builds an editable five-day class timetable in a Small Basic graphics window and exports its top
 * strip as a PNG. Main fills any empty lines in the input data files with defaults and then offers
 * four layouts. The chosen hour count vs selects a template form image, and interface lays out
 * click rectangles, time text boxes and colour controls around it. All subroutines share static
 * Primitive fields: msd maps a click to a cell or break, makehour and makebrake prompt, store and
 * save, and planchange wipes the strip and redraws everything through writehours with ask set to
 * "false".
 */
using System;

using ZENLANIX;

using Microsoft.SmallBasic.Library;

/// <summary>
/// Every subroutine takes no parameters and returns nothing, so inputs and outputs pass through the
/// static fields below. Callers set fields such as day, posit or h before calling the subroutine
/// that reads them.
/// </summary>
internal sealed class _SmallBasicProgram
{
    /// <summary>
    /// Defines the entry point of the program.
    /// </summary>
    [STAThread]
    private static void Main()
    {
        Microsoft.SmallBasic.Library.Internal.SmallBasicApplication.BeginProgram();
        Microsoft.SmallBasic.Library.GraphicsWindow.BackgroundColor = "Ivory";
        Microsoft.SmallBasic.Library.GraphicsWindow.Title = "Vytvářeč rozvrhů by PrilaDex";
        // Both version and linenum are only shown by the F1 message in kyd.
        version = "1.1";
        linenum = 707;
        dw = Microsoft.SmallBasic.Library.Desktop.Width;
        dh = Microsoft.SmallBasic.Library.Desktop.Height;
        gw = 480;
        gh = 470;
        // ask holds the text "true" or "false", and conditions treat "true" as true. It stays
        // "true" while the user edits, so makehour and makebrake prompt and save. writehours sets
        // it to "false" only for the length of a redraw.
        ask = "true";
        // Carriage return plus line feed; switchtemplate puts one after each entry of its numbered
        // template list.
        lf = Microsoft.SmallBasic.Library.Text.GetCharacter(13) + Microsoft.SmallBasic.Library.Text.GetCharacter(10);
        path = Microsoft.SmallBasic.Library.Program.Directory;
        // use.data holds the name of the template folder to start with. themepath and tmpath below
        // are built from that name, and switchtemplate later rebuilds both from the folder the
        // user picks.
        utpath = path + "/templates/use.data";
        tplname = Microsoft.SmallBasic.Library.File.ReadContents(utpath);
        themepath = path + "/templates/" + tplname + "/theme.data";
        tmpath = path + "/templates/" + tplname + "/";
        // The fallback font used when theme.data names "default", and the font createctb uses for
        // colour names.
        default_font = "Verdana";
        a = 1;
        while ((a <= 5))
        {
            i = 1;
            while ((i <= 11))
            {
                if ((Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/hours_day" + a + ".data", i) == ""))
                {
                    Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/hours_day" + a + ".data", i, " ");
                }
                
                i = (i + 1);
            }
            
            a = (a + 1);
        }
        
        b = 1;
        // Ten break lengths cover the gaps between at most 11 hours; any empty line defaults to 15
        // minutes.
        while ((b <= 10))
        {
            if ((Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/brakes.data", b) == ""))
            {
                Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/brakes.data", b, "15");
            }
            
            b = (b + 1);
        }
        
        c = 1;
        while ((c <= 11))
        {
            if ((Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/starttimes.data", c) == ""))
            {
                Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/starttimes.data", c, System.Convert.ToString((string)(c + 6)) + ":00");
            }
            
            if ((Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/endtimes.data", c) == ""))
            {
                Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/endtimes.data", c, System.Convert.ToString((string)(c + 6)) + ":45");
            }
            
            c = (c + 1);
        }
        
        Microsoft.SmallBasic.Library.GraphicsWindow.Width = gw;
        Microsoft.SmallBasic.Library.GraphicsWindow.Height = gh;
        // Centres the 480 by 470 chooser on the desktop; on a 1920 wide screen Left is (1920 -
        // 480) / 2 = 720.
        Microsoft.SmallBasic.Library.GraphicsWindow.Top = ((dh - gh) / 2);
        Microsoft.SmallBasic.Library.GraphicsWindow.Left = ((dw - gw) / 2);
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = "Blue";
        Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = 25;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(30, 100, "Zvolte nejvhodnější verzi rozvrhu");
        // This control theme is separate from the template colours that readtheme loads for the
        // timetable.
        ZENLANIX.Controls.LoadTheme("XPRoyale");
        b7 = ZENLANIX.Controls.AddButton(200, 40, "7 hodin (1-7)");
        b9 = ZENLANIX.Controls.AddButton(200, 40, "9 hodin (0-8)");
        b10 = ZENLANIX.Controls.AddButton(200, 40, "10 hodin (1-10)");
        b11 = ZENLANIX.Controls.AddButton(200, 40, "11 hodin (0-10)");
        // All four 200 wide buttons are centred at x = (480 - 200) / 2 = 140 and stacked 60 pixels
        // apart, from y 150 to 330.
        ZENLANIX.Controls.Move(b7, ((gw - 200) / 2), 150);
        ZENLANIX.Controls.Move(b9, ((gw - 200) / 2), 210);
        ZENLANIX.Controls.Move(b10, ((gw - 200) / 2), 270);
        ZENLANIX.Controls.Move(b11, ((gw - 200) / 2), 330);
        // formhnum maps each button's control name to its hour count (b7 to 7, b9 to 9 and so on),
        // so chooseform turns the clicked control into vs with one lookup.
        formhnum = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(7, formhnum, b7);
        formhnum = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(9, formhnum, b9);
        formhnum = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(10, formhnum, b10);
        formhnum = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(11, formhnum, b11);
        // All four buttons share one handler, and the chosen layout is told apart only through
        // formhnum.
        ZENLANIX.Controls.RegisterMouseDownEvent(b7, "chooseform");
        ZENLANIX.Controls.RegisterMouseDownEvent(b9, "chooseform");
        ZENLANIX.Controls.RegisterMouseDownEvent(b10, "chooseform");
        ZENLANIX.Controls.RegisterMouseDownEvent(b11, "chooseform");
        ZENLANIX.Dialogs.T_PromptDialogTitle = "Změnit/Nastavit";
        // Loads the colours, font, font scale and shade flag that interface, makehour and
        // createctb draw with. gettemplates then fills tmpl_list and tmpl_count for
        // switchtemplate.
        readtheme();
        gettemplates();
        Microsoft.SmallBasic.Library.TextWindow.PauseIfVisible();
        Microsoft.SmallBasic.Library.Internal.SmallBasicApplication.EndProgram();
    }
    
    private static Microsoft.SmallBasic.Library.Primitive version;
    
    private static Microsoft.SmallBasic.Library.Primitive linenum;
    
    /// <summary>
    /// Desktop size, used to centre the window whenever gw or gh changes.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive dw;
    
    private static Microsoft.SmallBasic.Library.Primitive dh;
    
    /// <summary>
    /// Current window size: 480 by 470 for the chooser, then at least 920 by 640 once a layout is
    /// chosen.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive gw;
    
    private static Microsoft.SmallBasic.Library.Primitive gh;
    
    private static Microsoft.SmallBasic.Library.Primitive ask;
    
    private static Microsoft.SmallBasic.Library.Primitive lf;
    
    /// <summary>
    /// Program folder; every input and template path is built from it.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive path;
    
    private static Microsoft.SmallBasic.Library.Primitive utpath;
    
    private static Microsoft.SmallBasic.Library.Primitive tplname;
    
    /// <summary>
    /// theme.data of the active template, read by readtheme.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive themepath;
    
    /// <summary>
    /// Folder of the active template, ending in a slash, that holds form_&lt;vs&gt;.png and
    /// separator.gif.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive tmpath;
    
    private static Microsoft.SmallBasic.Library.Primitive default_font;
    
    private static Microsoft.SmallBasic.Library.Primitive a;
    
    private static Microsoft.SmallBasic.Library.Primitive i;
    
    private static Microsoft.SmallBasic.Library.Primitive b;
    
    private static Microsoft.SmallBasic.Library.Primitive c;
    
    private static Microsoft.SmallBasic.Library.Primitive b7;
    
    private static Microsoft.SmallBasic.Library.Primitive b9;
    
    private static Microsoft.SmallBasic.Library.Primitive b10;
    
    private static Microsoft.SmallBasic.Library.Primitive b11;
    
    private static Microsoft.SmallBasic.Library.Primitive formhnum;
    
    /// <summary>
    /// Number of hour columns in the chosen layout: 7, 9, 10 or 11. Loops over hours run from 1 to
    /// vs, and loops over breaks from 1 to vs - 1.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive vs;
    
    /// <summary>
    /// Image-list name of the form picture. Its width rhw sets both the width of the cleared strip
    /// and the width of the exported image.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive rh_img;
    
    private static Microsoft.SmallBasic.Library.Primitive rhw;
    
    private static Microsoft.SmallBasic.Library.Primitive separ;
    
    private static Microsoft.SmallBasic.Library.Primitive msx;
    
    private static Microsoft.SmallBasic.Library.Primitive newhour;
    
    private static Microsoft.SmallBasic.Library.Primitive makeit;
    
    private static Microsoft.SmallBasic.Library.Primitive d;
    
    private static Microsoft.SmallBasic.Library.Primitive pos;
    
    /// <summary>
    /// Hit rectangles and text anchors of the hour cells, each a two-level array indexed first by
    /// day 1 to 5 and then by position 1 to vs; clickareas fills them.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive hourx;
    
    private static Microsoft.SmallBasic.Library.Primitive houry;
    
    private static Microsoft.SmallBasic.Library.Primitive hourw;
    
    private static Microsoft.SmallBasic.Library.Primitive hourh;
    
    /// <summary>
    /// Hour abbreviation for each [day][position], kept in step with line position of
    /// hours_day&lt;day&gt;.data.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive hourt;
    
    private static Microsoft.SmallBasic.Library.Primitive hourtx;
    
    private static Microsoft.SmallBasic.Library.Primitive hourty;
    
    private static Microsoft.SmallBasic.Library.Primitive hr;
    
    /// <summary>
    /// Break columns indexed 1 to vs - 1; brt holds the minutes shown in each.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive brx;
    
    private static Microsoft.SmallBasic.Library.Primitive bry;
    
    private static Microsoft.SmallBasic.Library.Primitive brw;
    
    private static Microsoft.SmallBasic.Library.Primitive brh;
    
    private static Microsoft.SmallBasic.Library.Primitive brt;
    
    private static Microsoft.SmallBasic.Library.Primitive brtx;
    
    private static Microsoft.SmallBasic.Library.Primitive brty;
    
    private static Microsoft.SmallBasic.Library.Primitive msy;
    
    private static Microsoft.SmallBasic.Library.Primitive da;
    
    private static Microsoft.SmallBasic.Library.Primitive posi;
    
    private static Microsoft.SmallBasic.Library.Primitive mx;
    
    private static Microsoft.SmallBasic.Library.Primitive my;
    
    /// <summary>
    /// day and posit name the cell that makehour and fixhour work on, and callers set both first.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive day;
    
    private static Microsoft.SmallBasic.Library.Primitive posit;
    
    private static Microsoft.SmallBasic.Library.Primitive hour;
    
    /// <summary>
    /// Index of the break makebrake works on; msd and writehours set it before the call.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive h;
    
    private static Microsoft.SmallBasic.Library.Primitive font;
    
    /// <summary>
    /// Font scale from theme.data divided by 100, so a stored 120 makes hour text 25 * 1.2 = 30
    /// points.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive fsm;
    
    private static Microsoft.SmallBasic.Library.Primitive hourcolor;
    
    /// <summary>
    /// Shade flag "true" or "false". When it is true, makehour first draws each hour text in
    /// shourcolor at an offset, underneath the main text.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive senable;
    
    private static Microsoft.SmallBasic.Library.Primitive shourcolor;
    
    /// <summary>
    /// Horizontal offsets that fixhour picks from text length and makehour reads: shift for
    /// one-part hours, pt1s and pt2s for the two halves of a split hour.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive shift;
    
    private static Microsoft.SmallBasic.Library.Primitive part1;
    
    private static Microsoft.SmallBasic.Library.Primitive part2;
    
    private static Microsoft.SmallBasic.Library.Primitive pt1s;
    
    private static Microsoft.SmallBasic.Library.Primitive pt2s;
    
    private static Microsoft.SmallBasic.Library.Primitive newbr;
    
    private static Microsoft.SmallBasic.Library.Primitive brlen;
    
    private static Microsoft.SmallBasic.Library.Primitive brshift;
    
    private static Microsoft.SmallBasic.Library.Primitive brbarlen;
    
    private static Microsoft.SmallBasic.Library.Primitive r1;
    
    private static Microsoft.SmallBasic.Library.Primitive brakecolor1;
    
    private static Microsoft.SmallBasic.Library.Primitive g1;
    
    private static Microsoft.SmallBasic.Library.Primitive b1;
    
    private static Microsoft.SmallBasic.Library.Primitive r2;
    
    private static Microsoft.SmallBasic.Library.Primitive brakecolor2;
    
    private static Microsoft.SmallBasic.Library.Primitive g2;
    
    private static Microsoft.SmallBasic.Library.Primitive b2;
    
    private static Microsoft.SmallBasic.Library.Primitive rstep;
    
    private static Microsoft.SmallBasic.Library.Primitive gstep;
    
    private static Microsoft.SmallBasic.Library.Primitive bstep;
    
    private static Microsoft.SmallBasic.Library.Primitive s;
    
    private static Microsoft.SmallBasic.Library.Primitive f;
    
    private static Microsoft.SmallBasic.Library.Primitive braketextcolor;
    
    private static Microsoft.SmallBasic.Library.Primitive len;
    
    private static Microsoft.SmallBasic.Library.Primitive len1;
    
    private static Microsoft.SmallBasic.Library.Primitive len2;
    
    private static Microsoft.SmallBasic.Library.Primitive q;
    
    private static Microsoft.SmallBasic.Library.Primitive w;
    
    private static Microsoft.SmallBasic.Library.Primitive brn;
    
    private static Microsoft.SmallBasic.Library.Primitive e;
    
    private static Microsoft.SmallBasic.Library.Primitive tbys;
    
    private static Microsoft.SmallBasic.Library.Primitive y;
    
    /// <summary>
    /// Text boxes per hour column, tb[y]["start"] and tb[y]["end"]. writetimes and savetimes read
    /// their current text, not the files.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive tb;
    
    private static Microsoft.SmallBasic.Library.Primitive n;
    
    private static Microsoft.SmallBasic.Library.Primitive v;
    
    private static Microsoft.SmallBasic.Library.Primitive sshift;
    
    private static Microsoft.SmallBasic.Library.Primitive eshift;
    
    private static Microsoft.SmallBasic.Library.Primitive stimecolor;
    
    private static Microsoft.SmallBasic.Library.Primitive etimecolor;
    
    private static Microsoft.SmallBasic.Library.Primitive ctbs;
    
    private static Microsoft.SmallBasic.Library.Primitive changecol1;
    
    private static Microsoft.SmallBasic.Library.Primitive changecol2;
    
    private static Microsoft.SmallBasic.Library.Primitive changecol3;
    
    private static Microsoft.SmallBasic.Library.Primitive changecol4;
    
    private static Microsoft.SmallBasic.Library.Primitive changecol5;
    
    private static Microsoft.SmallBasic.Library.Primitive changecol6;
    
    private static Microsoft.SmallBasic.Library.Primitive changecol7;
    
    private static Microsoft.SmallBasic.Library.Primitive resetcols;
    
    private static Microsoft.SmallBasic.Library.Primitive savecols;
    
    private static Microsoft.SmallBasic.Library.Primitive loadcols;
    
    private static Microsoft.SmallBasic.Library.Primitive scb;
    
    private static Microsoft.SmallBasic.Library.Primitive savendraw;
    
    private static Microsoft.SmallBasic.Library.Primitive changetm;
    
    private static Microsoft.SmallBasic.Library.Primitive newc;
    
    private static Microsoft.SmallBasic.Library.Primitive spath;
    
    private static Microsoft.SmallBasic.Library.Primitive cover;
    
    private static Microsoft.SmallBasic.Library.Primitive pbar;
    
    private static Microsoft.SmallBasic.Library.Primitive rh_graphic;
    
    private static Microsoft.SmallBasic.Library.Primitive ypos;
    
    private static Microsoft.SmallBasic.Library.Primitive xpos;
    
    private static Microsoft.SmallBasic.Library.Primitive tbox;
    
    private static Microsoft.SmallBasic.Library.Primitive svcol;
    
    private static Microsoft.SmallBasic.Library.Primitive sopacity;
    
    private static Microsoft.SmallBasic.Library.Primitive tmpl_list_url;
    
    /// <summary>
    /// Template folder names indexed from 1, built by gettemplates; tmpl_count is their number.
    /// </summary>
    private static Microsoft.SmallBasic.Library.Primitive tmpl_list;
    
    private static Microsoft.SmallBasic.Library.Primitive tmpl_count;
    
    private static Microsoft.SmallBasic.Library.Primitive tplist;
    
    private static Microsoft.SmallBasic.Library.Primitive num;
    
    /// <summary>
    /// Subroutine - chooseform
    /// </summary>
    private static void chooseform()
    {
        // LastEventSource is the name of the pressed button, and formhnum turns it into 7, 9, 10
        // or 11.
        vs = Microsoft.SmallBasic.Library.Primitive.GetArrayValue(formhnum, ZENLANIX.Controls.LastEventSource);
        @interface();
    }
    
    /// <summary>
    /// Subroutine - interface
    /// </summary>
    private static void @interface()
    {
        // The form picture is picked by hour count, so vs = 9 loads form_9.png from the active
        // template folder.
        rh_img = Microsoft.SmallBasic.Library.ImageList.LoadImage(tmpath + "form_" + vs + ".png");
        rhw = Microsoft.SmallBasic.Library.ImageList.GetWidthOfImage(rh_img);
        separ = Microsoft.SmallBasic.Library.ImageList.LoadImage(tmpath + "separator.gif");
        Microsoft.SmallBasic.Library.GraphicsWindow.Clear();
        // The window is at least 920 wide so the controls reaching x 795 fit, and it grows with a
        // wider form image.
        gw = Microsoft.SmallBasic.Library.Math.Max(920, rhw);
        gh = 640;
        Microsoft.SmallBasic.Library.GraphicsWindow.Width = gw;
        Microsoft.SmallBasic.Library.GraphicsWindow.Height = gh;
        Microsoft.SmallBasic.Library.GraphicsWindow.Top = ((dh - gh) / 2);
        Microsoft.SmallBasic.Library.GraphicsWindow.Left = ((dw - gw) / 2);
        Microsoft.SmallBasic.Library.GraphicsWindow.BackgroundColor = "Ivory";
        // clickareas must run before msd is attached and before writehours, because both read the
        // hour and break rectangles it builds.
        clickareas();
        Microsoft.SmallBasic.Library.GraphicsWindow.MouseDown += msd;
        Microsoft.SmallBasic.Library.GraphicsWindow.KeyDown += kyd;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawImage(rh_img, 0, 0);
        // The text boxes must exist before writehours, which ends in writetimes reading their
        // text.
        createtimebars();
        writehours();
        // createctb lists the current colours, and ctbb then adds the buttons beside those rows.
        createctb();
        ctbb();
        Microsoft.SmallBasic.Library.GraphicsWindow.PenColor = "Black";
        Microsoft.SmallBasic.Library.GraphicsWindow.PenWidth = 3;
        // The line at y 530 separates the editing area from the bottom band that holds the create
        // button.
        Microsoft.SmallBasic.Library.Shapes.AddLine(0, 530, gw, 530);
        Microsoft.SmallBasic.Library.GraphicsWindow.PenWidth = 2;
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = "Black";
        // x = gw - 178 is 742 for a 920 wide window and keeps the text at the same distance from
        // the right edge when a wider form image widens the window.
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText((gw - (920 - 742)), (gh - 20), "Made by Priladex");
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(0, (gh - 20), "F1 - INFO");
        makeit = ZENLANIX.Controls.AddButton(300, 60, "VYTVOŘIT ROZVRH");
        // Centres the 300 by 60 button in the 110 pixel band below the line: y = (640 - 530 - 60)
        // / 2 + 530 = 555.
        ZENLANIX.Controls.Move(makeit, ((gw - 300) / 2), (((gh - 530) - 60) / 2) + 530);
        ZENLANIX.Controls.RegisterMouseDownEvent(makeit, "MakeTheRozvrh");
    }
    
    /// <summary>
    /// Subroutine - clickareas
    /// </summary>
    private static void clickareas()
    {
        // Lays out a 5 by vs grid of 63 by 35 hour cells: column pos starts at x = 79 + (pos - 1)
        // * 96 and day d at y = 44 + (d - 1) * 35. For pos 3 and day 5 that gives (271, 184), and
        // the last row ends at 219, inside the 222 high strip.
        d = 1;
        while ((d <= 5))
        {
            pos = 1;
            while ((pos <= vs))
            {
                // The nested SetArrayValue reads the day's inner array, stores the position's
                // value in it and writes the inner array back under the day.
                hourx = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue((79 + ((pos - 1) * 96)), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourx, d), pos), hourx, d);
                houry = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue((44 + ((d - 1) * 35)), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(houry, d), pos), houry, d);
                hourw = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue(63, Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourw, d), pos), hourw, d);
                hourh = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue(35, Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourh, d), pos), hourh, d);
                // Hour names are loaded from the day files only here. After that, hourt is the
                // live copy that makehour updates and saves line by line.
                hourt = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/hours_day" + d + ".data", pos), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, d), pos), hourt, d);
                // The text anchor sits 3 pixels right of and 2 below the cell corner, and makehour
                // adds its length-dependent shifts to it.
                hourtx = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourx, d), pos) + 3), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, d), pos), hourtx, d);
                hourty = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(houry, d), pos) + 2), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, d), pos), hourty, d);
                pos = (pos + 1);
            }
            
            d = (d + 1);
        }
        
        // A break column fills each gap between hour cells: break hr starts at x = 143 + (hr - 1)
        // * 96 and is 31 wide. Break 1 covers 143 to 174, right after hour 1 ends at 79 + 63 = 142
        // and before hour 2 starts at 175. Break columns span the full strip height, 0 to 222.
        hr = 1;
        while ((hr <= (vs - 1)))
        {
            brx = Microsoft.SmallBasic.Library.Primitive.SetArrayValue((143 + ((hr - 1) * 96)), brx, hr);
            bry = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(0, bry, hr);
            brw = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(31, brw, hr);
            brh = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(222, brh, hr);
            // Break minutes come from brakes.data line hr, which Main filled with 15 where it was
            // empty.
            brt = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/brakes.data", hr), brt, hr);
            brtx = Microsoft.SmallBasic.Library.Primitive.SetArrayValue((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, hr) + 3), brtx, hr);
            brty = Microsoft.SmallBasic.Library.Primitive.SetArrayValue((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(bry, hr) + 2), brty, hr);
            hr = (hr + 1);
        }
    }
    
    /// <summary>
    /// Subroutine - activatemsd
    /// </summary>
    private static void activatemsd()
    {
        // Points the window's mouse handler back at msd after maketherozvrh switched it to nothing
        // for the export.
        Microsoft.SmallBasic.Library.GraphicsWindow.MouseDown += msd;
    }
    
    /// <summary>
    /// Subroutine - msd
    /// </summary>
    private static void msd()
    {
        // Tests the click against every hour cell and then every break column, with inclusive
        // edges. A click at (100, 50) gives mx = 21 and my = 6 for day 1, position 1, both within
        // the 63 by 35 cell, so that cell is edited. Hour and break columns do not share any x,
        // because hours end at 142 and breaks start at 143.
        msx = Microsoft.SmallBasic.Library.GraphicsWindow.MouseX;
        msy = Microsoft.SmallBasic.Library.GraphicsWindow.MouseY;
        da = 1;
        while ((da <= 5))
        {
            posi = 1;
            while ((posi <= vs))
            {
                mx = (msx - Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourx, da), posi));
                my = (msy - Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(houry, da), posi));
                if ((((mx >= 0) 
                            && (my >= 0)) 
                            && (mx <= Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourw, da), posi))) 
                            && (my <= Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourh, da), posi)))
                {
                    // makehour takes its cell from day and posit, so both are set before the call.
                    day = da;
                    posit = posi;
                    makehour();
                }
                
                posi = (posi + 1);
            }
            
            da = (da + 1);
        }
        
        hour = 1;
        while ((hour <= (vs - 1)))
        {
            mx = (msx - Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, hour));
            my = (msy - Microsoft.SmallBasic.Library.Primitive.GetArrayValue(bry, hour));
            if ((((mx >= 0) 
                        && (my >= 0)) 
                        && (mx <= Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brw, hour))) 
                        && (my <= Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brh, hour)))
            {
                h = hour;
                makebrake();
            }
            
            hour = (hour + 1);
        }
    }
    
    /// <summary>
    /// Subroutine - kyd
    /// </summary>
    private static void kyd()
    {
        // Only F1 reacts; it shows the version and linenum values set in Main.
        if ((Microsoft.SmallBasic.Library.GraphicsWindow.LastKey == "F1"))
        {
            Microsoft.SmallBasic.Library.GraphicsWindow.ShowMessage("Vytvářeč rozvrhů, verze: " + version + ", vytvořil Priladex v jazyce sBasic, zdroják obsahuje " + linenum + " řádků kódu.", "  INFO - O programu");
        }
        
    }
    
    /// <summary>
    /// Subroutine - makehour
    /// </summary>
    private static void makehour()
    {
        // In edit mode (ask "true") the user types the abbreviation, and an empty answer leaves
        // the cell, its file line and the screen unchanged. In redraw mode the stored hourt text
        // is drawn without a prompt.
        if (ask)
        {
            newhour = ZENLANIX.Dialogs.AskForTextLine("Zadejte zkratku hodiny. V případě půlené hodiny použijte \'/\' (např: AJ/NJ)");
            if ((newhour == ""))
            {
                return;
            }
            
            // The text is stored upper-cased, so a typed "aj/nj" is kept and drawn as "AJ/NJ".
            hourt = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Text.ConvertToUpperCase(newhour), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), hourt, day);
        }
        
        // fixhour must run after hourt is updated, because it derives shift, part1, part2, pt1s
        // and pt2s from the new text.
        fixhour();
        Microsoft.SmallBasic.Library.GraphicsWindow.FontName = font;
        // Font size follows the theme factor: 25 points when fsm is 1.
        Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = (25 * fsm);
        Microsoft.SmallBasic.Library.GraphicsWindow.PenColor = hourcolor;
        // GetIndexOf counts from 1 and gives 0 when "/" is absent, so a result below 1 selects a
        // one-part hour.
        if ((Microsoft.SmallBasic.Library.Text.GetIndexOf(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), "/") < 1))
        {
            // With shading on, the shadow copy is drawn first, 2 pixels right and 1 down, so the
            // main text drawn next lands on top of it.
            if (senable)
            {
                Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = shourcolor;
                Microsoft.SmallBasic.Library.GraphicsWindow.DrawText((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, day), posit) + (2 + shift)), (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, day), posit) + 1), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit));
            }
            
            Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = hourcolor;
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawText((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, day), posit) + shift), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, day), posit), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit));
        }
        else
        {
            // Splits at the first "/". For "AJ/NJ" the slash is at 3, part1 is the 2 characters
            // before it and part2 starts at 4, giving "AJ" and "NJ".
            part1 = Microsoft.SmallBasic.Library.Text.GetSubText(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), 1, (Microsoft.SmallBasic.Library.Text.GetIndexOf(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), "/") - 1));
            part2 = Microsoft.SmallBasic.Library.Text.GetSubTextToEnd(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), (Microsoft.SmallBasic.Library.Text.GetIndexOf(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), "/") + 1));
            // The halves use a 12 point font (times fsm) so both fit one 35 high cell, with part1
            // at the anchor and part2 16 pixels lower.
            Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = (12 * fsm);
            if (senable)
            {
                Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = shourcolor;
                Microsoft.SmallBasic.Library.GraphicsWindow.DrawText((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, day), posit) + pt1s), (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, day), posit) + 0.5), part1);
                Microsoft.SmallBasic.Library.GraphicsWindow.DrawText((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, day), posit) + pt2s), ((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, day), posit) - 0.5) + 16), part2);
            }
            
            Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = hourcolor;
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, day), posit) - 1) + pt1s), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, day), posit), part1);
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, day), posit) - 1) + pt2s), ((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, day), posit) - 1) + 16), part2);
            // The divider runs 15 pixels below the anchor, from x - 1 to x + 56, between the two
            // halves.
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawLine((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, day), posit) - 1), (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, day), posit) + 15), (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourtx, day), posit) + 56), (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourty, day), posit) + 15));
        }
        
        // Only an edit saves the line and redraws. planchange calls writehours, which calls
        // makehour with ask "false", so this guard also keeps a redraw from starting another
        // redraw.
        if (ask)
        {
            Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/hours_day" + day + ".data", posit, Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit));
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - makebrake
    /// </summary>
    private static void makebrake()
    {
        // In edit mode an empty answer or 0 cancels, leaving brt and brakes.data unchanged.
        if (ask)
        {
            newbr = ZENLANIX.Dialogs.AskForTextLine("Zadejte počet minut v přestávce (pouze číslem)");
            if (((newbr == "") 
                        || (newbr == 0)))
            {
                return;
            }
            
            brt = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(newbr, brt, h);
        }
        
        Microsoft.SmallBasic.Library.GraphicsWindow.FontName = font;
        Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = (20 * fsm);
        // One-digit minutes move 5 pixels right and longer ones 2 pixels left, so "5" and "15"
        // both sit near the middle of the 31 wide column.
        brlen = Microsoft.SmallBasic.Library.Text.GetLength(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brt, h));
        if ((brlen == 1))
        {
            brshift = 5;
        }
        else
        {
            brshift = -2;
        }
        
        // The bar is drawn only during redraws. An edit saves and calls planchange below instead,
        // and the writehours pass there draws every bar afresh.
        if ((ask == "false"))
        {
            // Bar length grows 7 pixels per minute from a base of 46 and is capped at 217, inside
            // the 222 strip. 15 minutes gives 15 * 7 + 46 = 151; 25 minutes would give 221 and is
            // cut to 217.
            brbarlen = Microsoft.SmallBasic.Library.Math.Min(Microsoft.SmallBasic.Library.Math.Abs(((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brt, h) * 7) + (44 + 2))), 217);
            r1 = ZENLANIX.Drawings.GetRedOfColor(brakecolor1);
            g1 = ZENLANIX.Drawings.GetGreenOfColor(brakecolor1);
            b1 = ZENLANIX.Drawings.GetBlueOfColor(brakecolor1);
            r2 = ZENLANIX.Drawings.GetRedOfColor(brakecolor2);
            g2 = ZENLANIX.Drawings.GetGreenOfColor(brakecolor2);
            b2 = ZENLANIX.Drawings.GetBlueOfColor(brakecolor2);
            // Splits the colour change into 15 steps. Columns brx+1 to brx+15 go from brakecolor1
            // toward brakecolor2, column brx+16 is brakecolor2, and brx+16 to brx+30 go back
            // toward brakecolor1, so the 31 wide column shades from both edges into the middle.
            rstep = ((r2 - r1) / 15);
            gstep = ((g2 - g1) / 15);
            bstep = ((b2 - b1) / 15);
            s = 0;
            while ((s <= 14))
            {
                Microsoft.SmallBasic.Library.GraphicsWindow.PenColor = Microsoft.SmallBasic.Library.GraphicsWindow.GetColorFromRGB((r1 + (s * rstep)), (g1 + (s * gstep)), (b1 + (s * bstep)));
                // Each pixel column is drawn in two pieces, from y 4 to 44 and from 44 to
                // brbarlen.
                Microsoft.SmallBasic.Library.GraphicsWindow.DrawLine(((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 1) + s), 4, ((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 1) + s), 44);
                Microsoft.SmallBasic.Library.GraphicsWindow.DrawLine(((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 1) + s), 44, ((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 1) + s), brbarlen);
                s = (s + 1);
            }
            
            Microsoft.SmallBasic.Library.GraphicsWindow.PenColor = Microsoft.SmallBasic.Library.GraphicsWindow.GetColorFromRGB(r2, g2, b2);
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawLine((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 16), 4, (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 16), 44);
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawLine((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 16), 44, (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 16), brbarlen);
            f = 0;
            while ((f <= 14))
            {
                Microsoft.SmallBasic.Library.GraphicsWindow.PenColor = Microsoft.SmallBasic.Library.GraphicsWindow.GetColorFromRGB((r2 - (f * rstep)), (g2 - (f * gstep)), (b2 - (f * bstep)));
                Microsoft.SmallBasic.Library.GraphicsWindow.DrawLine(((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 16) + f), 4, ((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 16) + f), 44);
                Microsoft.SmallBasic.Library.GraphicsWindow.DrawLine(((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 16) + f), 44, ((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h) + 16) + f), brbarlen);
                f = (f + 1);
            }
            
            // The separator image is placed 2 pixels above the lower end of the bar.
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawImage(separ, Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brx, h), (brbarlen - 2));
            Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = braketextcolor;
            // Minutes are wrapped to the column width brw of 31 and moved by brshift. "MIN"
            // follows 25 pixels lower in a fixed 12 point font.
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawBoundText((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brtx, h) + brshift), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brty, h), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brw, h), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brt, h));
            Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = 12;
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawText((Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brtx, h) - 2), (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brty, h) + 25), "MIN");
        }
        
        // Saves the new minutes to brakes.data line h, then redraws the whole strip.
        if (ask)
        {
            Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/brakes.data", h, Microsoft.SmallBasic.Library.Primitive.GetArrayValue(brt, h));
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - fixhour
    /// </summary>
    private static void fixhour()
    {
        // Sets the horizontal offsets makehour uses to roughly centre text in a 63 wide cell;
        // shorter text moves further right.
        len = Microsoft.SmallBasic.Library.Text.GetLength(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit));
        if ((Microsoft.SmallBasic.Library.Text.GetIndexOf(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), "/") < 1))
        {
            // One-part hours take +18 for 1 character, +10 for 2 and -1 for 3 or more. The blank
            // cells Main created hold one space and take the first branch. A length of 0 matches
            // none of these and keeps the previous shift.
            if ((len == 1))
            {
                shift = 18;
            }
            else if ((len == 2))
            {
                shift = 10;
            }
            else if ((len >= 3))
            {
                shift = -1;
            }
            
        }
        else
        {
            // The split matches makehour's, and each half gets its own offset: 23 for 1 character,
            // 18 for 2, 14 for 3 and -1 for 4 or more. For "AJ/NJ" both halves get 18.
            part1 = Microsoft.SmallBasic.Library.Text.GetSubText(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), 1, (Microsoft.SmallBasic.Library.Text.GetIndexOf(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), "/") - 1));
            part2 = Microsoft.SmallBasic.Library.Text.GetSubTextToEnd(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), (Microsoft.SmallBasic.Library.Text.GetIndexOf(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(hourt, day), posit), "/") + 1));
            len1 = Microsoft.SmallBasic.Library.Text.GetLength(part1);
            len2 = Microsoft.SmallBasic.Library.Text.GetLength(part2);
            if ((len1 == 1))
            {
                pt1s = 23;
            }
            else if ((len1 == 2))
            {
                pt1s = 18;
            }
            else if ((len1 == 3))
            {
                pt1s = 14;
            }
            else if ((len1 >= 4))
            {
                pt1s = -1;
            }
            
            if ((len2 == 1))
            {
                pt2s = 23;
            }
            else if ((len2 == 2))
            {
                pt2s = 18;
            }
            else if ((len2 == 3))
            {
                pt2s = 14;
            }
            else if ((len2 >= 4))
            {
                pt2s = -1;
            }
            
        }
        
    }
    
    /// <summary>
    /// Subroutine - writehours
    /// </summary>
    private static void writehours()
    {
        // Switches to redraw mode, so makehour and makebrake draw from the stored arrays without
        // prompting, saving or calling planchange. ask is set back to "true" before returning.
        ask = "false";
        q = 1;
        while ((q <= 5))
        {
            w = 1;
            while ((w <= vs))
            {
                day = q;
                posit = w;
                makehour();
                w = (w + 1);
            }
            
            q = (q + 1);
        }
        
        // There are vs - 1 breaks, one between each pair of neighbouring hours.
        brn = (vs - 1);
        e = 1;
        while ((e <= brn))
        {
            h = e;
            makebrake();
            e = (e + 1);
        }
        
        ask = "true";
        // Times are drawn last, over the form image at the top of each column.
        writetimes();
    }
    
    /// <summary>
    /// Subroutine - planchange
    /// </summary>
    private static void planchange()
    {
        // Paints the strip area (rhw wide, 222 high) with the background colour so old text and
        // bars vanish. It then redraws the form image and every hour, break and time through
        // writehours. Everything below y 222 is left untouched.
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = "Ivory";
        Microsoft.SmallBasic.Library.GraphicsWindow.FillRectangle(0, 0, rhw, 222);
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawImage(rh_img, 0, 0);
        writehours();
    }
    
    /// <summary>
    /// Subroutine - createtimebars
    /// </summary>
    private static void createtimebars()
    {
        // tbys moves the two rows of text boxes 20 pixels down, to y 250 and 273.
        tbys = 20;
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = "Black";
        Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = 12;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(3, (232 + tbys), "Začátek  ::");
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(3, (255 + tbys), "Konec     :: ");
        y = 1;
        while ((y <= vs))
        {
            // Each column gets a start box and an end box at the same x as its hour cells, 79 + (y
            // - 1) * 96. They are filled from line y of starttimes.data and endtimes.data and
            // stored as tb[y]["start"] and tb[y]["end"].
            tb = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue(ZENLANIX.Controls.AddTextBox(63, 21, Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/starttimes.data", y)), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, y), "start"), tb, y);
            ZENLANIX.Controls.Move(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, y), "start"), (79 + ((y - 1) * 96)), (230 + tbys));
            tb = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Primitive.SetArrayValue(ZENLANIX.Controls.AddTextBox(63, 21, Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/endtimes.data", y)), Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, y), "end"), tb, y);
            ZENLANIX.Controls.Move(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, y), "end"), (79 + ((y - 1) * 96)), (253 + tbys));
            y = (y + 1);
        }
        
    }
    
    /// <summary>
    /// Subroutine - savetimes
    /// </summary>
    private static void savetimes()
    {
        // Writes each column's box text back to line n of the two time files, then redraws so the
        // strip shows the new times.
        n = 1;
        while ((n <= vs))
        {
            Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/starttimes.data", n, ZENLANIX.Controls.GetText(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, n), "start")));
            Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/endtimes.data", n, ZENLANIX.Controls.GetText(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, n), "end")));
            n = (n + 1);
        }
        
        planchange();
    }
    
    /// <summary>
    /// Subroutine - writetimes
    /// </summary>
    private static void writetimes()
    {
        // Draws each column's times in the strip from the current text of the boxes. Times shorter
        // than 5 characters move right: "7:00" gets a start shift of 5 and an end shift of 2,
        // while "10:00" gets 0 for both.
        v = 1;
        while ((v <= vs))
        {
            if ((Microsoft.SmallBasic.Library.Text.GetLength(ZENLANIX.Controls.GetText(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, v), "start"))) < 5))
            {
                sshift = 5;
            }
            else
            {
                sshift = 0;
            }
            
            if ((Microsoft.SmallBasic.Library.Text.GetLength(ZENLANIX.Controls.GetText(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, v), "end"))) < 5))
            {
                eshift = 2;
            }
            else
            {
                eshift = 0;
            }
            
            Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = stimecolor;
            Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = 14;
            // The start time uses 14 points and is bound to 47 pixels at x = 95 + (v - 1) * 96 +
            // sshift, y 3.
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawBoundText(((95 + ((v - 1) * 96)) + sshift), 3, 47, ZENLANIX.Controls.GetText(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, v), "start")));
            Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = etimecolor;
            Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = 15;
            // The end time uses 15 points, is prefixed with "- " and is bound to 63 pixels from
            // the cell's own x, at y 21.
            Microsoft.SmallBasic.Library.GraphicsWindow.DrawBoundText(((79 + ((v - 1) * 96)) + eshift), 21, 63, ("- " + ZENLANIX.Controls.GetText(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tb, v), "end"))));
            v = (v + 1);
        }
        
    }
    
    /// <summary>
    /// Subroutine - createctb
    /// </summary>
    private static void createctb()
    {
        // Redraws the colour legend in place. The ivory fill at (9, 330), 691 by 300, removes the
        // previous colour names before the new ones are written, and the colour handlers call this
        // after each change.
        ctbs = 30;
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = "Ivory";
        Microsoft.SmallBasic.Library.GraphicsWindow.FillRectangle(9, (300 + ctbs), 691, 300);
        Microsoft.SmallBasic.Library.GraphicsWindow.FontSize = (16 * fsm);
        // Labels use Courier New so the "::" column lines up; the font is set back to the theme
        // font at the end.
        Microsoft.SmallBasic.Library.GraphicsWindow.FontName = "Courier New";
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = "Black";
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(10, (300 + ctbs), "Barva hodin             ::");
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(10, (325 + ctbs), "Barva času přestávek    ::");
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(10, (350 + ctbs), "Barva grafu přestávky 1 ::");
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(10, (375 + ctbs), "Barva grafu přestávky 2 ::");
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(10, (400 + ctbs), "Barva času hodiny 1     ::");
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(10, (425 + ctbs), "Barva času hodiny 2     ::");
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(10, (450 + ctbs), "Barva stínu             ::");
        Microsoft.SmallBasic.Library.GraphicsWindow.FontName = default_font;
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = hourcolor;
        // Each colour name is written in its own colour at x 271. Rows run 25 pixels apart from y
        // 330, in the same order as the buttons made by ctbb.
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(271, (300 + ctbs), hourcolor);
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = braketextcolor;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(271, (325 + ctbs), braketextcolor);
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = brakecolor1;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(271, (350 + ctbs), brakecolor1);
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = brakecolor2;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(271, (375 + ctbs), brakecolor2);
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = stimecolor;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(271, (400 + ctbs), stimecolor);
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = etimecolor;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(271, (425 + ctbs), etimecolor);
        Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = shourcolor;
        Microsoft.SmallBasic.Library.GraphicsWindow.DrawText(271, (450 + ctbs), shourcolor);
        Microsoft.SmallBasic.Library.GraphicsWindow.FontName = font;
    }
    
    /// <summary>
    /// Subroutine - ctbb
    /// </summary>
    private static void ctbb()
    {
        ctbs = 30;
        // Seven "*" buttons at x 380 line up with the seven legend rows, and button n runs chcn
        // for the colour in row n. Each name passed to RegisterMouseDownEvent is the subroutine
        // run when that control is pressed.
        changecol1 = ZENLANIX.Controls.AddButton(25, 20, "*");
        ZENLANIX.Controls.Move(changecol1, 380, (300 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(changecol1, "chc1");
        changecol2 = ZENLANIX.Controls.AddButton(25, 20, "*");
        ZENLANIX.Controls.Move(changecol2, 380, (325 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(changecol2, "chc2");
        changecol3 = ZENLANIX.Controls.AddButton(25, 20, "*");
        ZENLANIX.Controls.Move(changecol3, 380, (350 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(changecol3, "chc3");
        changecol4 = ZENLANIX.Controls.AddButton(25, 20, "*");
        ZENLANIX.Controls.Move(changecol4, 380, (375 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(changecol4, "chc4");
        changecol5 = ZENLANIX.Controls.AddButton(25, 20, "*");
        ZENLANIX.Controls.Move(changecol5, 380, (400 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(changecol5, "chc5");
        changecol6 = ZENLANIX.Controls.AddButton(25, 20, "*");
        ZENLANIX.Controls.Move(changecol6, 380, (425 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(changecol6, "chc6");
        changecol7 = ZENLANIX.Controls.AddButton(25, 20, "*");
        ZENLANIX.Controls.Move(changecol7, 380, (450 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(changecol7, "chc7");
        resetcols = ZENLANIX.Controls.AddButton(120, 45, "Původní barvy");
        ZENLANIX.Controls.Move(resetcols, 425, (300 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(resetcols, "rescols");
        savecols = ZENLANIX.Controls.AddButton(120, 45, "Uložit barvy");
        ZENLANIX.Controls.Move(savecols, 425, (350 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(savecols, "svcols");
        loadcols = ZENLANIX.Controls.AddButton(120, 45, "Načíst barvy");
        ZENLANIX.Controls.Move(loadcols, 425, (400 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(loadcols, "ldcols");
        // The shade checkbox starts in the state of senable from the theme, and setshade runs on
        // mouse up.
        scb = ZENLANIX.Controls.AddCheckBox("Stíny hodin");
        ZENLANIX.Controls.Move(scb, 425, (450 + ctbs));
        if (senable)
        {
            ZENLANIX.Controls.SetChecked(scb, "True");
        }
        else
        {
            ZENLANIX.Controls.SetChecked(scb, "False");
        }
        
        ZENLANIX.Controls.RegisterMouseUpEvent(scb, "SetShade");
        // "SaveTimes" runs savetimes and "SwitchTemplate" runs switchtemplate.
        savendraw = ZENLANIX.Controls.AddButton(120, 45, "Nastavit časy");
        ZENLANIX.Controls.Move(savendraw, 675, (300 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(savendraw, "SaveTimes");
        changetm = ZENLANIX.Controls.AddButton(120, 45, "Změnit šablonu");
        ZENLANIX.Controls.Move(changetm, 550, (300 + ctbs));
        ZENLANIX.Controls.RegisterMouseDownEvent(changetm, "SwitchTemplate");
    }
    
    /// <summary>
    /// Subroutine - chc1
    /// </summary>
    private static void chc1()
    {
        // Pattern shared by chc1 to chc7: ask for a colour, do nothing if the dialog returns
        // empty, otherwise store it, refresh the legend and redraw the strip.
        newc = 0;
        newc = ZENLANIX.Dialogs.AskForColor();
        if ((newc == ""))
        {
        }
        else
        {
            // Colour of hour abbreviations and of the divider in split hours.
            hourcolor = newc;
            createctb();
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - chc2
    /// </summary>
    private static void chc2()
    {
        newc = 0;
        newc = ZENLANIX.Dialogs.AskForColor();
        if ((newc == ""))
        {
        }
        else
        {
            // Text colour of break minutes and their "MIN" label.
            braketextcolor = newc;
            createctb();
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - chc3
    /// </summary>
    private static void chc3()
    {
        newc = 0;
        newc = ZENLANIX.Dialogs.AskForColor();
        if ((newc == ""))
        {
        }
        else
        {
            // Gradient colour at both outer edges of each break column.
            brakecolor1 = newc;
            createctb();
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - chc4
    /// </summary>
    private static void chc4()
    {
        newc = 0;
        newc = ZENLANIX.Dialogs.AskForColor();
        if ((newc == ""))
        {
        }
        else
        {
            // Gradient colour at the middle of each break column.
            brakecolor2 = newc;
            createctb();
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - chc5
    /// </summary>
    private static void chc5()
    {
        newc = 0;
        newc = ZENLANIX.Dialogs.AskForColor();
        if ((newc == ""))
        {
        }
        else
        {
            // Colour of start times in the strip.
            stimecolor = newc;
            createctb();
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - chc6
    /// </summary>
    private static void chc6()
    {
        newc = 0;
        newc = ZENLANIX.Dialogs.AskForColor();
        if ((newc == ""))
        {
        }
        else
        {
            // Colour of end times in the strip.
            etimecolor = newc;
            createctb();
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - chc7
    /// </summary>
    private static void chc7()
    {
        newc = 0;
        newc = ZENLANIX.Dialogs.AskForColor();
        if ((newc == ""))
        {
        }
        else
        {
            // Shadow colour, used only while senable is "true".
            shourcolor = newc;
            createctb();
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - maketherozvrh
    /// </summary>
    private static void maketherozvrh()
    {
        // An empty path means the save dialog returned no file, and nothing happens.
        spath = ZENLANIX.Dialogs.AskForSaveLocation2("png");
        if ((spath == ""))
        {
        }
        else
        {
            Microsoft.SmallBasic.Library.GraphicsWindow.BrushColor = "DarkGray";
            Microsoft.SmallBasic.Library.GraphicsWindow.PenColor = "DarkGray";
            // A 70% opaque grey rectangle covers the area below the strip, from y 222, during the
            // export.
            cover = ZENLANIX.Controls.AddRectangle(920, 468);
            ZENLANIX.Controls.Move(cover, 0, 222);
            ZENLANIX.Controls.SetOpacity(cover, 0.7);
            // MouseDown now goes to the empty nothing handler, so clicks on the grid start no
            // edits while pixels are copied; activatemsd restores msd at the end.
            Microsoft.SmallBasic.Library.GraphicsWindow.MouseDown += nothing;
            pbar = ZENLANIX.Controls.AddProgressBar(940, 30, 0);
            ZENLANIX.Controls.SetRotationAngle(pbar, -25);
            ZENLANIX.Controls.Move(pbar, -15, 440);
            // Only the top strip is exported. The bitmap is rhw by 222 and is filled by reading
            // each window pixel with GetPixel and painting a 1 by 1 rectangle of that colour.
            rh_graphic = ZENLANIX.Drawings.CreateEmpyGraphics(rhw, 222);
            ypos = 0;
            while ((ypos <= 222))
            {
                xpos = 0;
                while ((xpos <= rhw))
                {
                    ZENLANIX.Drawings.FillRectangle(rh_graphic, Microsoft.SmallBasic.Library.GraphicsWindow.GetPixel(xpos, ypos), xpos, ypos, 1, 1);
                    xpos = (xpos + 1);
                }
                
                // Progress is the share of rows done: at row 111 it is 111 / 222 * 100 = 50.
                ZENLANIX.Controls.SetText(pbar, ((ypos / 222) * 100));
                ypos = (ypos + 1);
            }
            
            ZENLANIX.Controls.Remove(pbar);
            tbox = ZENLANIX.Controls.AddTextBox(800, 20, " Probíhá ukládání ...");
            // The text box is shown only around the save call.
            ZENLANIX.Drawings.SaveGraphicsToFile(rh_graphic, spath);
            ZENLANIX.Controls.Remove(tbox);
            Microsoft.SmallBasic.Library.GraphicsWindow.ShowMessage(("Rozvrh byl úspěšně uložen do" + spath), "Rozvrh hotov!");
            ZENLANIX.Controls.Remove(cover);
            activatemsd();
        }
        
    }
    
    /// <summary>
    /// Subroutine - setshade
    /// </summary>
    private static void setshade()
    {
        // Reads the checkbox, stores "true" or "false" in senable for makehour, then redraws.
        if ((ZENLANIX.Controls.GetChecked(scb) == "True"))
        {
            senable = "true";
        }
        else
        {
            senable = "false";
        }
        
        planchange();
    }
    
    /// <summary>
    /// Subroutine - rescols
    /// </summary>
    private static void rescols()
    {
        // Reloads the active template's theme.data, which also restores font, font scale and shade
        // flag, then refreshes the legend and the strip.
        readtheme();
        createctb();
        planchange();
    }
    
    /// <summary>
    /// Subroutine - ldcols
    /// </summary>
    private static void ldcols()
    {
        hourcolor = Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/colors.data", 1);
        braketextcolor = Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/colors.data", 2);
        brakecolor1 = Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/colors.data", 3);
        brakecolor2 = Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/colors.data", 4);
        stimecolor = Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/colors.data", 5);
        etimecolor = Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/colors.data", 6);
        shourcolor = Microsoft.SmallBasic.Library.File.ReadLine(path + "/input/colors.data", 7);
        createctb();
        planchange();
    }
    
    /// <summary>
    /// Subroutine - svcols
    /// </summary>
    private static void svcols()
    {
        svcol = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(hourcolor, svcol, 1);
        svcol = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(braketextcolor, svcol, 2);
        svcol = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(brakecolor1, svcol, 3);
        svcol = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(brakecolor2, svcol, 4);
        svcol = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(stimecolor, svcol, 5);
        svcol = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(etimecolor, svcol, 6);
        svcol = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(shourcolor, svcol, 7);
        i = 1;
        while ((i <= 7))
        {
            Microsoft.SmallBasic.Library.File.WriteLine(path + "/input/colors.data", i, Microsoft.SmallBasic.Library.Primitive.GetArrayValue(svcol, i));
            i = (i + 1);
        }
        
    }
    
    /// <summary>
    /// Subroutine - readtheme
    /// </summary>
    private static void readtheme()
    {
        i = 2;
        hourcolor = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        braketextcolor = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        brakecolor1 = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        brakecolor2 = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        stimecolor = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        etimecolor = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        shourcolor = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        sopacity = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        senable = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        font = Microsoft.SmallBasic.Library.File.ReadLine(themepath, i);
        i = (i + 2);
        // Dividing by 100 turns the percentage into the factor fsm, so 100 leaves sizes unchanged.
        fsm = (Microsoft.SmallBasic.Library.File.ReadLine(themepath, i) / 100);
        i = (i + 2);
        // The word "default" selects default_font, set to Verdana in Main.
        if ((font == "default"))
        {
            font = default_font;
        }
        
        Microsoft.SmallBasic.Library.GraphicsWindow.FontName = font;
    }
    
    /// <summary>
    /// Subroutine - gettemplates
    /// </summary>
    private static void gettemplates()
    {
        // Each subfolder of templates is a template. Its name is the text after "templates/":
        // GetIndexOf gives the start of that 10-character marker and +10 skips it, so
        // ".../templates/blue" yields "blue".
        tmpl_list_url = Microsoft.SmallBasic.Library.File.GetDirectories(path + "/templates/");
        i = 1;
        while ((i <= Microsoft.SmallBasic.Library.Array.GetItemCount(tmpl_list_url)))
        {
            tmpl_list = Microsoft.SmallBasic.Library.Primitive.SetArrayValue(Microsoft.SmallBasic.Library.Text.GetSubTextToEnd(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tmpl_list_url, i), (Microsoft.SmallBasic.Library.Text.GetIndexOf(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tmpl_list_url, i), "templates/") + 10)), tmpl_list, i);
            i = (i + 1);
        }
        
        tmpl_count = Microsoft.SmallBasic.Library.Array.GetItemCount(tmpl_list);
    }
    
    /// <summary>
    /// Subroutine - switchtemplate
    /// </summary>
    private static void switchtemplate()
    {
        // Builds a numbered list, "(1) name" and so on, one entry per line ended by lf, for the
        // prompt.
        tplist = "";
        i = 1;
        while ((i <= tmpl_count))
        {
            tplist = (tplist + ("(" + i + ") " + Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tmpl_list, i) + lf));
            i = (i + 1);
        }
        
        num = ZENLANIX.Dialogs.AskForTextLine(("Vyberte templatu: (napište její číslo)" + lf + tplist));
        // Accepts only a non-empty number that is a key of tmpl_list; anything else leaves the
        // template unchanged.
        if ((((num != "") 
                    && (Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tmpl_list, num) != "")) 
                    && ZENLANIX.SmallBasic.IsNumber(num)))
        {
            tplname = Microsoft.SmallBasic.Library.Primitive.GetArrayValue(tmpl_list, num);
            themepath = path + "/templates/" + tplname + "/theme.data";
            tmpath = path + "/templates/" + tplname + "/";
            readtheme();
            Microsoft.SmallBasic.Library.GraphicsWindow.FontName = font;
            // The old images are released before the new ones load. The layout stays the same, so
            // the new folder's form_<vs>.png is used.
            ZENLANIX.Drawings.ReleaseImageFromImageList(rh_img);
            ZENLANIX.Drawings.ReleaseImageFromImageList(separ);
            rh_img = Microsoft.SmallBasic.Library.ImageList.LoadImage(tmpath + "form_" + vs + ".png");
            // The new form image may be wider or narrower, so the strip and window widths follow it.
            rhw = Microsoft.SmallBasic.Library.ImageList.GetWidthOfImage(rh_img);
            gw = Microsoft.SmallBasic.Library.Math.Max(920, rhw);
            Microsoft.SmallBasic.Library.GraphicsWindow.Width = gw;
            separ = Microsoft.SmallBasic.Library.ImageList.LoadImage(tmpath + "separator.gif");
            // The legend and the strip are redrawn with the new theme's colours.
            createctb();
            planchange();
        }
        
    }
    
    /// <summary>
    /// Subroutine - Nothing
    /// </summary>
    private static void nothing()
    {
    }
}
