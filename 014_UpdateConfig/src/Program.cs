/*
 * Upgrades the service's config file when it has no brightValueThreshold line. Main first scans
 * the file for that keyword and stops if it finds it. Otherwise it backs the file up to the .OLD
 * name, reads the backup, and rebuilds the text in a StringBuilder. While rebuilding it drops some
 * keys, clones existing lines under new key names, and folds the numbered centerX/centerY values
 * into list-valued keys. It then overwrites the original file. The keyword is written only when a
 * centerY6 or decimals line exists, so only then does a second run see the file as already
 * upgraded.
 */
using System;
using System.IO;
using System.Text;

namespace UpdateConfig {
  class Program {
    private const string CONFIG_FILENAME     = "DirectoryMonitorService.exe.config";
    private const string CONFIG_FILENAME_OLD = "DirectoryMonitorService.exe.config.OLD";
    private const string NEW_CONFIG_KEYWORD  = "brightValueThreshold";

    /// <summary>
    /// Expects a line such as &lt;add key="k" value="v"/&gt;, which splits on '=' into three parts.
    /// The third part, "v"/&gt;, has its quotes and /&gt; removed to give v. It throws if the line
    /// has fewer than two '=' signs, and a value holding '=' is cut at that sign.
    /// </summary>
    static string readValue (string line) {
      return line.Split ('=')[2].Replace ("\"", "").Replace ("/>", "");
    }
    /// <summary>
    /// Keeps everything up to the second '=' and rebuilds the rest as "newValue"/&gt;, so any text
    /// after the closing /&gt; is lost. For example, &lt;add key="a" value="5"/&gt; with "190"
    /// becomes &lt;add key="a" value="190"/&gt;.
    /// </summary>
    static string changeValue (string line, string newValue) {
      string[] keyValues = line.Split ('=');
      keyValues[2] = "\"" + newValue + "\"/>";
      return String.Join ("=", keyValues);
    }
    static void Main (string[] args) {
      bool foundNew = false;

      // If the config file is absent, nothing is read or written.
      if (File.Exists (CONFIG_FILENAME)) {
        using (StreamReader sr = new StreamReader (CONFIG_FILENAME)) {
          string line = String.Empty;
          while ((line = sr.ReadLine ()) != null) {
            // This is a substring test on the raw line, so the keyword anywhere in a line, even
            // inside a comment, counts as already upgraded.
            if (line.Contains (NEW_CONFIG_KEYWORD)) {
              Console.WriteLine ("New config file -- no need to update.");
              foundNew = true;
              break;
            }
          }
          sr.Close ();
        }
        if (!foundNew) {
          Console.WriteLine ("Old config file -- need to update.");
          if (File.Exists (CONFIG_FILENAME_OLD)) {
            File.Delete (CONFIG_FILENAME_OLD);
          }
          // The source lines are read from the backup copy, so the original can be overwritten
          // safely at the end.
          File.Copy (CONFIG_FILENAME, CONFIG_FILENAME_OLD, true);
          string[] lines = File.ReadAllLines (CONFIG_FILENAME_OLD);
          StringBuilder sb = new StringBuilder ();
          string digitColumns = String.Empty, digitRows = String.Empty;
          string centerX0 = String.Empty, centerX1 = String.Empty, centerX2 = String.Empty, centerX3 = String.Empty, centerX4 = String.Empty, centerX5 = String.Empty, centerX6 = String.Empty;
          string centerY0 = String.Empty, centerY1 = String.Empty, centerY2 = String.Empty, centerY3 = String.Empty, centerY4 = String.Empty, centerY5 = String.Empty, centerY6 = String.Empty;
          bool replacedResize = false;
          for (int i = 0; i < lines.Length; i++) {
            // These are substring matches, so any key containing one of these names is dropped
            // too.
            if (lines[i].Contains ("totalFragmentsPerImage") ||
                lines[i].Contains ("device.nodeID.nodeID") ||
                lines[i].Contains ("totalColumns") ||
                lines[i].Contains ("totalRows") ||
                lines[i].Contains ("totalFragments")) {
              //delete these lines
              continue;
            }
            // The original line is kept, and two new keys are cloned from its markup with fixed
            // values.
            if (lines[i].Contains ("oldFilesTimeoutMinutes")) {
              sb.Append (lines[i]);
              sb.Append (Environment.NewLine);
              sb.Append (changeValue (lines[i], "190").Replace ("oldFilesTimeoutMinutes", "initialPayloadBytes"));
              sb.Append (Environment.NewLine);

              sb.Append (changeValue (lines[i], "198").Replace ("oldFilesTimeoutMinutes", "secondaryPayloadBytes"));
              sb.Append (Environment.NewLine);
              continue;
            }

            // The centerX/centerY lines themselves are never written out. Their values are held
            // here until the centerY6 line arrives.
            if (lines[i].Contains ("centerX0")) {
              centerX0 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerX1")) {
              centerX1 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerX2")) {
              centerX2 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerX3")) {
              centerX3 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerX4")) {
              centerX4 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerX5")) {
              centerX5 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerX6")) {
              centerX6 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerY0")) {
              centerY0 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerY1")) {
              centerY1 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerY2")) {
              centerY2 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerY3")) {
              centerY3 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerY4")) {
              centerY4 = readValue (lines[i]);
              continue;
            }
            if (lines[i].Contains ("centerY5")) {
              centerY5 = readValue (lines[i]);
              continue;
            }
            // Values are merged only at centerY6, so center lines that come after it are lost.
            // Missing values leave empty slots: X values 10 and 20 with the rest absent give "10,
            // 20, , , , , ". Each new key is made by renaming centerY6 in a copy of this line.
            if (lines[i].Contains ("centerY6")) {
              centerY6 = readValue (lines[i]);
              sb.Append (changeValue (lines[i], centerX0 + ", " + centerX1 + ", " + centerX2 + ", " + centerX3 + ", " + centerX4 + ", " + centerX5 + ", " + centerX6).Replace ("centerY6", "centerX"));
              sb.Append (Environment.NewLine);
              sb.Append (changeValue (lines[i], centerY0 + ", " + centerY1 + ", " + centerY2 + ", " + centerY3 + ", " + centerY4 + ", " + centerY5 + ", " + centerY6).Replace ("centerY6", "centerY"));
              sb.Append (Environment.NewLine);

              sb.Append (changeValue (lines[i], "1, 1, 1, 1, 1, 1, 1").Replace ("centerY6", "gamma"));
              sb.Append (Environment.NewLine);
              sb.Append (changeValue (lines[i], "2").Replace ("centerY6", "decimals"));
              sb.Append (Environment.NewLine);
              sb.Append (changeValue (lines[i], "200").Replace ("centerY6", NEW_CONFIG_KEYWORD));
              sb.Append (Environment.NewLine);
              sb.Append (changeValue (lines[i], "18").Replace ("centerY6", "brightCountThreshold"));
              sb.Append (Environment.NewLine);
              // Resetting these fields restarts the resize handling for any section that follows.
              replacedResize = false;
              digitRows = String.Empty;
              continue;
            }

            // An existing decimals line is kept, and the two threshold keys are inserted after it.
            if (lines[i].Contains ("decimals")) {
              sb.Append (lines[i]);
              sb.Append (Environment.NewLine);

              sb.Append (changeValue (lines[i], "200").Replace ("decimals", NEW_CONFIG_KEYWORD));
              sb.Append (Environment.NewLine);
              sb.Append (changeValue (lines[i], "18").Replace ("decimals", "brightCountThreshold"));
              sb.Append (Environment.NewLine);
              replacedResize = false;
              digitRows = String.Empty;
              continue;
            }

            // The line is remembered for building resizeCols, and it still falls through to be
            // written unchanged.
            if (lines[i].Contains ("digitColumns")) {
              digitColumns = lines[i];
            }

            if (lines[i].Contains ("digitRows")) {
              digitRows = lines[i];
            }

            if (lines[i].Contains ("resizeCols") || lines[i].Contains ("resizeRows")) {
              // Resize lines are kept while no digitRows line has been seen, or until one resize
              // line has been written. After that they are dropped, so they do not duplicate the
              // copies derived from digitRows.
              if (!replacedResize || digitRows == String.Empty) {
                sb.Append (lines[i]);
                sb.Append (Environment.NewLine);
                replacedResize = true;
              }
            } else {
              sb.Append (lines[i]);
              sb.Append (Environment.NewLine);
              // The first digitRows line with no resize line written before it is followed by
              // resizeCols and resizeRows lines cloned from the digit lines. If no digitColumns
              // line came earlier, an empty line is written in its place.
              if (lines[i].Contains ("digitRows") && !replacedResize) {
                sb.Append (digitColumns.Replace ("digitColumns", "resizeCols"));
                sb.Append (Environment.NewLine);
                sb.Append (digitRows.Replace ("digitRows", "resizeRows"));
                sb.Append (Environment.NewLine);
                replacedResize = true;
              }
            }
          }
          // Replaces the whole original file with the rebuilt text. Every line, including the
          // last, ends with Environment.NewLine.
          File.WriteAllText (CONFIG_FILENAME, sb.ToString ());
        }
      }
    }
  }
}
