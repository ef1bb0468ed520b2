/*
 * Reads eleven positional command-line arguments, calls one of four mnd_module1 routines chosen by
 * the first argument, and writes the returned table to an XML file. Mode 1 writes 13 rows, mode 2
 * writes 365, mode 3 writes 8760 and mode 4 writes 525600, each with fourteen values. Arguments
 * are parsed first, then the computation and the file writing run inside a second try, so the two
 * phases fail in different ways: silently during parsing, and with a message and exit code 1
 * afterwards.
 */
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
      // without output or message.
      if (args.Length == 11)
      {
        // These defaults are never used for output, because all eleven arguments must be present
        // and each one overwrites its variable.
        int mode = 0;
        double lat = 0.0, lon = 0.0, alt = 0.0, tzone = 0.0;
        int lage = 0, beginnP = 0, endP = 0;
        string datapath = string.Empty, folder = string.Empty, file = string.Empty;

        for (int i = 0; i < args.Length; i++)
        {
          // Each argument is parsed in its own try; a bad number such as "abc" or "2.5" for an
          // integer ends the program at once with exit code 0 and no file written.
          try
          {
          switch(i)
          {
          case 0:
             // Argument order is fixed: mode, latitude, longitude, altitude, time zone, situation class,
             // first and last year, data folder, then the two strings joined into the output path.
             mode = Convert.ToInt32 (args[i]);
             break;
          case 1:
             lat = Convert.ToDouble (args[i]);
             break;
          case 2:
             lon = Convert.ToDouble (args[i]);
             break;
          case 3:
             alt = Convert.ToDouble (args[i]);
             break;
          case 4:
             tzone = Convert.ToDouble (args[i]);
             break;
          case 5:
             // This and the two year arguments are later narrowed to short; in C#'s default
             // unchecked context a value like 40000 would wrap to -25536 rather than fail.
             lage = Convert.ToInt32 (args[i]);
             break;
          case 6:
             beginnP = Convert.ToInt32 (args[i]);
             break;
          case 7:
             endP = Convert.ToInt32 (args[i]);
             break;
          case 8:
             datapath = args[i];
             break;
          case 9:
             folder = args[i];
             break;
          case 10:
             file = args[i];
             break;
            }
          }
          catch { return; }
        }

        // Exceptions from the computation or from file creation and writing are caught here and
        // reported on standard error. A mode outside 1 to 4 matches no case, so nothing is written
        // and the exit code stays 0.
        try
        {
          switch(mode)
          {
             case 1:
               mnd_class1.f15_14s months;
               // Coordinates, altitude and time zone are narrowed from double to float and the
               // integers to short before the call. The other three modes pass the same arguments.
               months = mnd_module1.get_meteo_m ((float) lat, (float) lon, (float) alt, (float) tzone, (short) lage, (short) beginnP, (short) endP, datapath);

               // The output path is folder and file joined with no separator, plus ".xml"; an
               // existing file of that name is overwritten.
               System.IO.StreamWriter sw = new System.IO.StreamWriter(folder + file + ".xml");
                 // The header declares utf-8, which matches the StreamWriter(path) constructor's
                 // default UTF-8 encoding.
                 sw.Write ("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n" +
                             "<climate_data>\n");

               // The loop walks the second array index, so each entry is one column of the table.
               // Zeile runs from 1 to 13, and Wert1 to Wert14 take the first index 0 to 13. For
               // example, i4 = 0 gives Zeile='1' and Wert1 from index [0,0].
               for (int i4 = 0; i4 < 13; i4++)
               {
                 // Values are joined by string concatenation, so each float appears in its default
                 // invariant-culture text form inside single-quoted attributes.
                 sw.Write ("  <entry Zeile='" + (i4 + 1) +
                                       "' Wert1='"  + months.fd[0,i4] +
                                       "' Wert2='"  + months.fd[1,i4] +
                                       "' Wert3='"  + months.fd[2,i4] +
                                       "' Wert4='"  + months.fd[3,i4] +
                                       "' Wert5='"  + months.fd[4,i4] +
                                       "' Wert6='"  + months.fd[5,i4] +
                                       "' Wert7='"  + months.fd[6,i4] +
                                       "' Wert8='"  + months.fd[7,i4] +
                                       "' Wert9='"  + months.fd[8,i4] +
                                       "' Wert10='"  + months.fd[9,i4] +
                                       "' Wert11='"  + months.fd[10,i4] +
                                       "' Wert12='"  + months.fd[11,i4] +
                                       "' Wert13='"  + months.fd[12,i4] +
                                       "' Wert14='"  + months.fd[13,i4] +
                                       "'/>\n");
               }
                 sw.Write ("</climate_data>");
               // Close flushes the buffered text to disk; without it the end of the file,
               // including the closing tag, could be lost.
               sw.Close ();
                 break;

             // day resolution
             case 2:

               mnd_class1.f367_14s days;
               days = mnd_module1.get_meteo_d ((float) lat, (float) lon, (float) alt, (float) tzone, (short) lage, (short) beginnP, (short) endP, datapath);

               System.IO.StreamWriter sd = new System.IO.StreamWriter(folder + file + ".xml");
                 sd.Write ("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n" +
                             "<climate_data>\n");

               // Entries 1 to 365 read second indices 0 to 364 of the daily table.
               for (int i4 = 0; i4 < 365; i4++)
               {
                 sd.Write ("  <entry Zeile='" + (i4 + 1) +
                                       "' Wert1='"  + days.fd[0,i4] +
                                       "' Wert2='"  + days.fd[1,i4] +
                                       "' Wert3='"  + days.fd[2,i4] +
                                       "' Wert4='"  + days.fd[3,i4] +
                                       "' Wert5='"  + days.fd[4,i4] +
                                       "' Wert6='"  + days.fd[5,i4] +
                                       "' Wert7='"  + days.fd[6,i4] +
                                       "' Wert8='"  + days.fd[7,i4] +
                                       "' Wert9='"  + days.fd[8,i4] +
                                       "' Wert10='"  + days.fd[9,i4] +
                                       "' Wert11='"  + days.fd[10,i4] +
                                       "' Wert12='"  + days.fd[11,i4] +
                                       "' Wert13='"  + days.fd[12,i4] +
                                       "' Wert14='"  + days.fd[13,i4] +
                                       "'/>\n");
               }
                 sd.Write ("</climate_data>");
               sd.Close ();
                 break;

             // hour resolution
             case 3:

               // The hourly case repeats the monthly layout, with one entry per hour of a 365-day
               // year.
               mnd_class1.f8762_14s hours;
               hours = mnd_module1.get_meteo_h ((float) lat, (float) lon, (float) alt, (float) tzone, (short) lage, (short) beginnP, (short) endP, datapath);

               System.IO.StreamWriter sh = new System.IO.StreamWriter(folder + file + ".xml");
                 sh.Write ("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n" +
                             "<climate_data>\n");

               // 8760 is 365 × 24, so entries run from Zeile='1' to Zeile='8760'.
               for (int i4 = 0; i4 < 8760; i4++)
               {
                 sh.Write ("  <entry Zeile='" + (i4 + 1) +
                                       "' Wert1='"  + hours.fd[0,i4] +
                                       "' Wert2='"  + hours.fd[1,i4] +
                                       "' Wert3='"  + hours.fd[2,i4] +
                                       "' Wert4='"  + hours.fd[3,i4] +
                                       "' Wert5='"  + hours.fd[4,i4] +
                                       "' Wert6='"  + hours.fd[5,i4] +
                                       "' Wert7='"  + hours.fd[6,i4] +
                                       "' Wert8='"  + hours.fd[7,i4] +
                                       "' Wert9='"  + hours.fd[8,i4] +
                                       "' Wert10='"  + hours.fd[9,i4] +
                                       "' Wert11='"  + hours.fd[10,i4] +
                                       "' Wert12='"  + hours.fd[11,i4] +
                                       "' Wert13='"  + hours.fd[12,i4] +
                                       "' Wert14='"  + hours.fd[13,i4] +
                                       "'/>\n");
               }
                 sh.Write ("</climate_data>");
               sh.Close ();
                 break;

             // minute resolution
             case 4:

               // Minute resolution builds the largest table of the four modes, and the file gets
               // one entry line per minute.
               mnd_class1.f525602_14s minutes;
               minutes = mnd_module1.get_meteo_min ((float) lat, (float) lon, (float) alt, (float) tzone, (short) lage, (short) beginnP, (short) endP, datapath);

               System.IO.StreamWriter sm = new System.IO.StreamWriter(folder + file + ".xml");
                 sm.Write ("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n" +
                             "<climate_data>\n");

               // 525600 is 365 × 24 × 60; each of these lines carries fourteen values.
               for (int i4 = 0; i4 < 525600; i4++)
               {
                 sm.Write ("  <entry Zeile='" + (i4 + 1) +
                                       "' Wert1='"  + minutes.fd[0,i4] +
                                       "' Wert2='"  + minutes.fd[1,i4] +
                                       "' Wert3='"  + minutes.fd[2,i4] +
                                       "' Wert4='"  + minutes.fd[3,i4] +
                                       "' Wert5='"  + minutes.fd[4,i4] +
                                       "' Wert6='"  + minutes.fd[5,i4] +
                                       "' Wert7='"  + minutes.fd[6,i4] +
                                       "' Wert8='"  + minutes.fd[7,i4] +
                                       "' Wert9='"  + minutes.fd[8,i4] +
                                       "' Wert10='"  + minutes.fd[9,i4] +
                                       "' Wert11='"  + minutes.fd[10,i4] +
                                       "' Wert12='"  + minutes.fd[11,i4] +
                                       "' Wert13='"  + minutes.fd[12,i4] +
                                       "' Wert14='"  + minutes.fd[13,i4] +
                                       "'/>\n");
               }
                 sm.Write ("</climate_data>");
               // As in the other modes, Close is what flushes this very large output to the file.
               sm.Close ();
                 break;
          }
        }
        catch (Exception ex)
        {
          // Only the exception message is printed, without type or stack trace. Setting ExitCode
          // lets a calling script detect the failure after Main returns.
          Console.Error.WriteLine (ex.Message);
          Environment.ExitCode = 1;
        }
      }
    }
  }
}
