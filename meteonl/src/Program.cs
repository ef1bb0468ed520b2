using System;
using System.Windows.Forms;
using System.Globalization;
using renberix;

namespace meteo_nl
{
  internal class Program
  {
    private static void Main(string[] args)
    {
      Application.CurrentCulture = CultureInfo.InvariantCulture;

      // Exactly eleven positional arguments are required; with any other count the program exits
      // without output or message. The first test adds nothing once the count is 11.
      if ((args.Length > 0) && (args.Length == 11))
      {
        int intxf = 0;
        double numlon = 0.0, numlat = 0.0, elevat = 0.0, surf = 0.0;
        int month = 0, vsnid = 0, bhlayer = 0;
        string strclass = string.Empty, username = string.Empty, file = string.Empty;

        for (int i = 0; i < args.Length; i++)
        {
          string tmpstr = args[i];
          try
          {
          switch(i)
          {
          case 0:
             // Argument order is fixed: mode, longitude, latitude, elevation, surface, month, the
             // two short ids, class, then the two strings joined into the output path.
             intxf = Convert.ToInt32 (tmpstr);
             break;
          case 1:
             numlon = Convert.ToDouble (tmpstr);
             break;
          case 2:
             numlat = Convert.ToDouble (tmpstr);
             break;
          case 3:
             elevat = Convert.ToDouble (tmpstr);
             break;
          case 4:
             surf  = Convert.ToDouble (tmpstr);
             break;
          case 5:
             month = Convert.ToInt32 (tmpstr);
             break;
          case 6:
             vsnid = Convert.ToInt32 (tmpstr);
             break;
          case 7:
             bhlayer = Convert.ToInt32 (tmpstr);
             break;
          case 8:
             strclass = tmpstr;
             break;
          case 9:
             username = tmpstr;
             break;
          case 10:
             file = tmpstr;
             break;
            }
          }
          catch { return; }
        }

        try
        {
          // Modes 1 to 4 pick monthly, daily, hourly and minute resolution; any other value falls
          // through and writes nothing.
          switch(intxf)
          {
             case 1:
               mnd_class1.f15_14s vh;
               // The numeric settings are narrowed to float and short for the library call;
               // integer values outside the short range will not survive the cast.
               vh = mnd_module1.get_meteo_m ((float) numlon, (float) numlat, (float) elevat, (float) surf, (short) month, (short) vsnid, (short) bhlayer, strclass);

               // The output path is username and file joined with no separator, plus ".xml"; an
               // existing file of that name is overwritten.
               System.IO.StreamWriter sw = new System.IO.StreamWriter(username + file + ".xml");
                 sw.Write ("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n" +
                             "<climate_data>\n");

               // Thirteen rows are written for the monthly result, with Zeile running 1 to 13.
               for (int i4 = 0; i4 < 13; i4++)
               {
                 // Each row writes columns 0 to 13 of fd as Wert1 to Wert14, so fd must have at
                 // least 14 entries in its first dimension and at least as many in its second as
                 // the loop count.
                 string tmpstr = "  <entry Zeile='" + Convert.ToString(i4 + 1) +
                                       "' Wert1='"  + vh.fd[0,i4] +
                                       "' Wert2='"  + vh.fd[1,i4] +
                                       "' Wert3='"  + vh.fd[2,i4] +
                                       "' Wert4='"  + vh.fd[3,i4] +
                                       "' Wert5='"  + vh.fd[4,i4] +
                                       "' Wert6='"  + vh.fd[5,i4] +
                                       "' Wert7='"  + vh.fd[6,i4] +
                                       "' Wert8='"  + vh.fd[7,i4] +
                                       "' Wert9='"  + vh.fd[8,i4] +
                                       "' Wert10='"  + vh.fd[9,i4] +
                                       "' Wert11='"  + vh.fd[10,i4] +
                                       "' Wert12='"  + vh.fd[11,i4] +
                                       "' Wert13='"  + vh.fd[12,i4] +
                                       "' Wert14='"  + vh.fd[13,i4] +
                                       "'/>\n";

                  sw.Write (tmpstr);
               }
                 sw.Write ("</climate_data>");
               sw.Close ();
                 break;

             // day resolution
             case 2:

               mnd_class1.f367_14s ff;
               ff = mnd_module1.get_meteo_d ((float) numlon, (float) numlat, (float) elevat, (float) surf, (short) month, (short) vsnid, (short) bhlayer, strclass);

               System.IO.StreamWriter sd = new System.IO.StreamWriter(username + file + ".xml");
                 sd.Write ("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n" +
                             "<climate_data>\n");

               // One row per day of a 365-day year; Zeile runs 1 to 365.
               for (int i4 = 0; i4 < 365; i4++)
               {
                 string tmpstr = "  <entry Zeile='" + Convert.ToString(i4 + 1) +
                                       "' Wert1='"  + ff.fd[0,i4] +
                                       "' Wert2='"  + ff.fd[1,i4] +
                                       "' Wert3='"  + ff.fd[2,i4] +
                                       "' Wert4='"  + ff.fd[3,i4] +
                                       "' Wert5='"  + ff.fd[4,i4] +
                                       "' Wert6='"  + ff.fd[5,i4] +
                                       "' Wert7='"  + ff.fd[6,i4] +
                                       "' Wert8='"  + ff.fd[7,i4] +
                                       "' Wert9='"  + ff.fd[8,i4] +
                                       "' Wert10='"  + ff.fd[9,i4] +
                                       "' Wert11='"  + ff.fd[10,i4] +
                                       "' Wert12='"  + ff.fd[11,i4] +
                                       "' Wert13='"  + ff.fd[12,i4] +
                                       "' Wert14='"  + ff.fd[13,i4] +
                                       "'/>\n";

                  sd.Write (tmpstr);
               }
                 sd.Write ("</climate_data>");
               sd.Close ();
                 break;

             // hour resolution
             case 3:

               mnd_class1.f8762_14s kl;
               kl = mnd_module1.get_meteo_h ((float) numlon, (float) numlat, (float) elevat, (float) surf, (short) month, (short) vsnid, (short) bhlayer, strclass);

               System.IO.StreamWriter sh = new System.IO.StreamWriter(username + file + ".xml");
                 sh.Write ("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n" +
                             "<climate_data>\n");

               // One row per hour of a 365-day year: 365 * 24 = 8760.
               for (int i4 = 0; i4 < 8760; i4++)
               {
                 string tmpstr = "  <entry Zeile='" + Convert.ToString(i4 + 1) +
                                       "' Wert1='"  + kl.fd[0,i4] +
                                       "' Wert2='"  + kl.fd[1,i4] +
                                       "' Wert3='"  + kl.fd[2,i4] +
                                       "' Wert4='"  + kl.fd[3,i4] +
                                       "' Wert5='"  + kl.fd[4,i4] +
                                       "' Wert6='"  + kl.fd[5,i4] +
                                       "' Wert7='"  + kl.fd[6,i4] +
                                       "' Wert8='"  + kl.fd[7,i4] +
                                       "' Wert9='"  + kl.fd[8,i4] +
                                       "' Wert10='"  + kl.fd[9,i4] +
                                       "' Wert11='"  + kl.fd[10,i4] +
                                       "' Wert12='"  + kl.fd[11,i4] +
                                       "' Wert13='"  + kl.fd[12,i4] +
                                       "' Wert14='"  + kl.fd[13,i4] +
                                       "'/>\n";

                  sh.Write (tmpstr);
               }
                 sh.Write ("</climate_data>");
               sh.Close ();
                 break;

             // minute resolution
             case 4:

               mnd_class1.f525602_14s mm;
               mm = mnd_module1.get_meteo_min ((float) numlon, (float) numlat, (float) elevat, (float) surf, (short) month, (short) vsnid, (short) bhlayer, strclass);

               System.IO.StreamWriter sm = new System.IO.StreamWriter(username + file + ".xml");
                 sm.Write ("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n" +
                             "<climate_data>\n");

               // One row per minute of a 365-day year: 365 * 24 * 60 = 525600. Every row is built
               // and written one at a time, so the file grows large but memory stays at one row.
               for (int i4 = 0; i4 < 525600; i4++)
               {
                 string tmpstr = "  <entry Zeile='" + Convert.ToString(i4 + 1) +
                                       "' Wert1='"  + mm.fd[0,i4] +
                                       "' Wert2='"  + mm.fd[1,i4] +
                                       "' Wert3='"  + mm.fd[2,i4] +
                                       "' Wert4='"  + mm.fd[3,i4] +
                                       "' Wert5='"  + mm.fd[4,i4] +
                                       "' Wert6='"  + mm.fd[5,i4] +
                                       "' Wert7='"  + mm.fd[6,i4] +
                                       "' Wert8='"  + mm.fd[7,i4] +
                                       "' Wert9='"  + mm.fd[8,i4] +
                                       "' Wert10='"  + mm.fd[9,i4] +
                                       "' Wert11='"  + mm.fd[10,i4] +
                                       "' Wert12='"  + mm.fd[11,i4] +
                                       "' Wert13='"  + mm.fd[12,i4] +
                                       "' Wert14='"  + mm.fd[13,i4] +
                                       "'/>\n";

                  sm.Write (tmpstr);
               }
                 sm.Write ("</climate_data>");
               sm.Close ();
                 break;
          }
        }
        catch (Exception ex)
        {
          Console.Error.WriteLine (ex.Message);
          Environment.ExitCode = 1;
        }
      }
    }
  }
}
