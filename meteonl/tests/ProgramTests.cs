/*
 * Runs meteonl's non-public static Main through reflection with fixed arguments and checks the XML
 * it writes in each mode. Run builds the argument list, invokes Main, loads the entry elements and
 * deletes the file, while Value reads one numbered attribute as a float. Tests share the temp
 * prefix Output along with process-wide Console.Error and Environment.ExitCode.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

// The library keeps its state in module globals: no two tests may run at once.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ProgramTests
{
  /// <summary>
  /// A file-name prefix in the temp folder, not a folder: Run appends the mode and ".xml" to it.
  /// </summary>
  private static readonly string Output = Path.Combine(Path.GetTempPath(), "meteonl-tests-");

  // Runs meteonl's Main at Zürich and returns the entries of the XML it writes.
  private static XElement[] Run(string mode, int argCount = 11, string output = null)
  {
    output = output ?? Output;
    string[] args = { mode, "47.38", "8.57", "556", "1", "0", "1990", "2005",
                      Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data") + "/", output, mode };
    File.Delete(Output + mode + ".xml");
    var main = System.Reflection.Assembly.Load("meteonl").GetType("meteo_nl.Program")
      .GetMethod("Main", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
    // Take(argCount) trims the fixed list, so a count of 10 drops its last element.
    main.Invoke(null, new object[] { args.Take(argCount).ToArray() });
    // A missing file yields null, which the failure tests assert on.
    if (!File.Exists(output + mode + ".xml")) return null;
    var rows = XDocument.Load(output + mode + ".xml").Root.Elements("entry").ToArray();
    File.Delete(output + mode + ".xml");
    return rows;
  }

  private static float Value(XElement entry, int column)
  {
    return float.Parse(entry.Attribute("Wert" + column).Value, System.Globalization.CultureInfo.InvariantCulture);
  }

  [Fact]
  public void WrongArgumentCountWritesNothing()
  {
    Assert.Null(Run("1", 10));
  }

  [Fact]
  public void AnOutputThatCannotBeWrittenIsReported()
  {
    var stderr = Console.Error;
    var error = new StringWriter();
    Console.SetError(error);
    Assert.Null(Run("1", 11, Output + "no-such-folder/"));
    Console.SetError(stderr);
    // ExitCode is reset before any assert, so a failing assert cannot leave 1 behind for later
    // tests.
    int code = Environment.ExitCode;
    Environment.ExitCode = 0;
    Assert.Equal(1, code);
    Assert.NotEqual("", error.ToString());
  }

  [Fact]
  public void MonthsOfZurichHaveAWarmJuly()
  {
    var rows = Run("1");
    Assert.Equal(13, rows.Length);
    Assert.InRange(Value(rows[6], 8) - Value(rows[0], 8), 15, 21);
  }

  [Fact]
  public void DaysVaryAndRainFallsOnSomeOnly()
  {
    var rows = Run("2");
    Assert.Equal(365, rows.Length);
    Assert.Contains(rows, r => Value(r, 6) == 0);
    Assert.Contains(rows, r => Value(r, 6) > 0);
    Assert.True(rows.Select(r => Value(r, 8)).Distinct().Count() > 300);
  }

  [Fact]
  public void HoursAreDarkAtNightAndBrightAtNoon()
  {
    var rows = Run("3");
    Assert.Equal(8760, rows.Length);
    // Index 196 * 24 + 1 = 4705 is hour 1 of day index 196.
    Assert.Equal(0, Value(rows[196 * 24 + 1], 1));
    var noon = rows[196 * 24 + 12];
    Assert.True(Value(noon, 1) > 0);
    Assert.InRange(Value(noon, 11), 1, Value(noon, 1));
  }

  [Fact]
  public void MinutesVaryWithinADaytimeHour()
  {
    var rows = Run("4");
    // 525600 = 365 * 24 * 60 minute rows.
    Assert.Equal(525600, rows.Length);
    // Skips (196 * 24 + 12) * 60 = 282960 rows to reach that day's hour 12.
    var hour = rows.Skip((196 * 24 + 12) * 60).Take(60).Select(r => Value(r, 1));
    Assert.True(hour.Distinct().Count() > 30);
  }
}
