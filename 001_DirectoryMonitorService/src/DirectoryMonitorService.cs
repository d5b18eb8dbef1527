/*
 * Runs as a Windows service that watches a directory for image fragment files, joins each complete
 * set into a grayscale PGM image, reads a row of digits from it and stores the reading. OnStart
 * loads the configured node IDs and starts a FileSystemWatcher whose Created events all go to
 * DirectoryChanged, one at a time. DirectoryChanged asks CheckAllFragmentsReceived whether every
 * fragment is present, ReconstructImage joins them, ExtractDigitPGM and BlankDigitCheck cut out
 * and screen each digit, and ProcessPGM prepares it for the native digitAnalysis classifier. The
 * ten scores per digit become a number, ArchiveProcessedFiles moves the files away and
 * WriteResultToDatabase stores the reading. Steps pass data as files in configured directories,
 * named from the fields of the fragment file name, so they must run in this order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.IO;
using System.ServiceProcess;
using System.Drawing;
using System.Drawing.Imaging;
using System.Configuration;
using NLog;
using System.Text.RegularExpressions;

namespace DirectoryMonitorService
{
    /// <summary>
    /// Almost nothing is kept between events: each image is rebuilt from file names and
    /// configuration. Only m_SaveDiagnostic, the static GlobalVariables and the two dictionaries
    /// used by CheckFinalResult persist.
    /// </summary>
    public class DirectoryMonitorService : ServiceBase
    {
        /// <summary>
        /// Process-wide state. frameCount is a two-digit counter used only by the masking branch of
        /// DirectoryChanged. deviceList holds the node IDs read from configuration in OnStart and
        /// is checked in CheckAllFragmentsReceived.
        /// </summary>
        public static class GlobalVariables
        {
            public static int frameCount = 0;
            /// <summary>
            /// Entries are appended in OnStart and never cleared, so the list only grows during the
            /// life of the process.
            /// </summary>
            public static List<int> deviceList = new List<int>();
        }
        
        /// <summary>
        /// Two named NLog loggers so configuration rules can route them apart. This one gets the
        /// processing trace; analysisLogger gets one line per classified digit with file name,
        /// value, bright pixel count and scores.
        /// </summary>
        private static NLog.Logger logger = LogManager.GetLogger("DirectoryMonitorServiceRules");
        private static NLog.Logger analysisLogger = LogManager.GetLogger("DirectoryMonitorServiceAnalysisRules");
        /// <summary>
        /// Set once in OnStart, true only when the registry value DiagnosticInfo equals 1, and
        /// passed on with every database write.
        /// </summary>
        private bool m_SaveDiagnostic;
        /// <summary>
        /// Held in a field for the life of the service; OnStart creates it and attaches
        /// DirectoryChanged to its Created event.
        /// </summary>
        FileSystemWatcher fileSystemWatcher;
        private System.ComponentModel.IContainer components;
        
        /// <summary>
        /// Create and AttemptAdd are called only once, in OnStart, as a startup check of the native
        /// library. The handle from Create goes straight into AttemptAdd and is not kept.
        /// </summary>
        [DllImport("TestDll.dll")]
        public static extern IntPtr Create(int x);

        [DllImport("TestDll.dll")]
        public static extern int AttemptAdd(IntPtr a, int y);

        /// <summary>
        /// Also called only in OnStart, and its result is only logged.
        /// </summary>
        [DllImport("CLibrary.dll")]
        public static extern int Adding99(int x);

        /// <summary>
        /// Declared with Cdecl, unlike the three imports above, which use the platform default; the
        /// string argument is marshalled as an ANSI string, the DllImport default.
        /// </summary>
        [DllImport("CLibrary.dll", CallingConvention = CallingConvention.Cdecl)] 
        public static extern IntPtr writeString(string str);

        /// <summary>
        /// Takes the model folder and the path of a preprocessed digit PGM. DirectoryChanged reads
        /// the returned pointer as ten consecutive floats, one score for each digit value 0 to 9.
        /// </summary>
        [DllImport("CLibrary.dll", CallingConvention = CallingConvention.Cdecl)] 
        public static extern IntPtr digitAnalysis(string modelFolder, string imageFile);

        /// <summary>
        /// Per node ID, the last reading and its timestamp (100-ns ticks, as in fragment names)
        /// that CheckFinalResult accepted. Both dictionaries are written together, and only when a
        /// reading passes its checks.
        /// </summary>
        Dictionary<int, int> m_TALVITRALastReadings = new Dictionary<int, int>();
        Dictionary<int, long> m_TALVITRALastTimestamps = new Dictionary<int, long>();

        /// <summary>
        /// InitializeComponent only sets the service name; everything that reads configuration, the
        /// registry or native libraries waits for OnStart.
        /// </summary>
        public DirectoryMonitorService()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Runs the same startup the service controller would, with no arguments, so the class can
        /// also be started from other code.
        /// </summary>
        public void Start()
        {
            OnStart(null);
        }

        /// <summary>
        /// Order matters: deviceList must be filled before the watcher starts raising events,
        /// because CheckAllFragmentsReceived treats any node not in it as never ready.
        /// </summary>
        protected override void OnStart(string[] args)
        {
 
            // useDatabase is fixed at 1, so the registry branch always runs; if the key or the
            // value is absent, GetRegistryValue throws and startup stops.
            int useDatabase = 1;
            // x is the sample input for the native library check below; y and z hold its results
            // only for the log line.
            int x = 5;
            int y, z;

            logger.Info("OnStart - Starting");
            
            // This sets the frame count for the vault displays
            GlobalVariables.frameCount = 0;


            if (useDatabase!=0)
            {
                // Any registry value other than 1 turns the diagnostic flag off.
                m_SaveDiagnostic = GetRegistryValue("DiagnosticInfo") == 1;
                logger.Info("Using database mode");

            }
            else
            {
                logger.Info("Not using database mode");
            }

            // Initial test of the native libraries
            y = AttemptAdd(Create(x), 11);
            z = Adding99(x);
            logger.Info("OnStart - Initial dll test - x: " + x.ToString() + ", y: " + y.ToString() + ", z: " + z.ToString());

            // Every appSettings key ending in .totalDigits marks one configured device and maps to
            // its digit count. A device without this key is unknown to the service, even if its
            // other keys exist.
            Dictionary<string, string> deviceKeyList = ConfigurationManager.AppSettings.AllKeys.Where(k => k.EndsWith(".totalDigits")).ToDictionary(k => k, v => ConfigurationManager.AppSettings[v]);
            var deviceList = deviceKeyList.Select(kvp => $"{kvp.Key}: {kvp.Value.ToString()}");

            var deviceListAsString = string.Join(Environment.NewLine, deviceList);

            logger.Info("Num Devices in Config File: " + deviceKeyList.Count);

            foreach (var device in deviceKeyList.Keys.ToArray())
            {
                // device is a string like "device.nodeID1000.totalDigits"
                var parts = device.Split('.');
                // Splitting the middle part on "nodeID" leaves an empty string and the number, and
                // Last picks the number, e.g. nodeID1000 gives 1000. A middle part with no valid
                // number after nodeID makes Int32.Parse throw and stops startup.
                var nodeAsAString = parts[1].Split(new[] { "nodeID" }, StringSplitOptions.None).Last();
                // Appended, not replaced, so a second OnStart in the same process lists each node
                // twice; the Contains checks still work.
                GlobalVariables.deviceList.Add(Int32.Parse(nodeAsAString));
            }

            logger.Info("nodeIDs in Config File: [{0}]", string.Join(",", GlobalVariables.deviceList));

            {
                // Directory settings are joined to file names by plain string concatenation in
                // most of this class, so each should end with a path separator.
                string incomingFilesDirectory = ConfigurationManager.AppSettings["incomingFilesDirectory"];

                // Monitor for file creation.
                fileSystemWatcher = new FileSystemWatcher(incomingFilesDirectory);
                fileSystemWatcher.EnableRaisingEvents = true;
                fileSystemWatcher.IncludeSubdirectories = true;
                logger.Info("OnStart - File Watcher Started.");

                // Callback function for every new file.
                fileSystemWatcher.Created += new FileSystemEventHandler(DirectoryChanged);
            }
        }

        // Called for every file created in the incoming directory
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] // one file at a time: events come on several threads, and fragments arriving together were each assembled and stored
        private void DirectoryChanged(Object sender, FileSystemEventArgs e)
        {

            // Both are local constants: writeDB keeps database writes on and m_MaskLastDigit keeps
            // the frame counter branch off.
            bool writeDB = true;
            bool m_MaskLastDigit = false;
            
            string incomingFilesDirectory, assembledImageDirectory, processedDirectory, imageArchiveDirectory;

            String name = Path.GetFileName(e.FullPath);

            string message = string.Format("{0} - {1}", e.ChangeType, e.FullPath);
            logger.Info("DirectoryChange - " + message);

            // Init
            incomingFilesDirectory = ConfigurationManager.AppSettings["incomingFilesDirectory"];
            // Fragments arrive in incoming, the joined PGM is written to assembled, and processed
            // receives archived fragments and leftovers. imageArchive receives the assembled image
            // itself (see ArchiveProcessedFiles).
            assembledImageDirectory = ConfigurationManager.AppSettings["assembledImageDirectory"];
            processedDirectory = ConfigurationManager.AppSettings["processedDirectory"];
            imageArchiveDirectory = ConfigurationManager.AppSettings["imageArchiveDirectory"];

            // Filled by CheckAllFragmentsReceived from the triggering fragment's name; they end up
            // in the report as RSSI and battery.
            int batteryLevel = 0;
            int rssi = 0;

            bool readyToAssemble;
            // Besides the count, the call below moves timed-out and duplicate fragments out of the
            // incoming directory. ReconstructImage depends on that, because it proceeds only when
            // the file count matches exactly.
            int totalExpectedFragments=0;

            (readyToAssemble, totalExpectedFragments) = CheckAllFragmentsReceived(e.FullPath, incomingFilesDirectory, processedDirectory, out batteryLevel, out rssi);
            logger.Trace("DirectoryChanged - Total Fragments Per Image: " + totalExpectedFragments.ToString() + " - readyToAssemble: "+readyToAssemble.ToString());
            int nodeID = 0;

            string strImageNum = "";
            
            float[] analysisResult;
            
            // Passed in as 0, and ReconstructImage returns 0 for it in every case, so the analysis
            // branch below runs whenever reconstruction is attempted.
            int imageNum=0;
            int cols = 0;
            int rows = 0;
            
            string assembledImageFilename = "";
            long fileTimeStamp = 0;

            int imgWidth = 0, imgHeight = 0, imgScale = 0;
            byte[,] pixValues;

            // Model used by the native digit classifier
            string modelFolder = ConfigurationManager.AppSettings["modelDirectory"];

            // Only the event for whichever fragment completes the set gets past this test; events
            // for earlier fragments return after the check.
            if (readyToAssemble) {

                logger.Trace("DirectoryChanged - All fragments received. Starting Reconstruction.");
                (nodeID, strImageNum, imageNum, cols, rows, assembledImageFilename, fileTimeStamp) = ReconstructImage(e.FullPath, incomingFilesDirectory, assembledImageDirectory, processedDirectory, totalExpectedFragments, imageNum);
                logger.Trace("DirectoryChanged - Exited ReconstructImage: " + imageNum.ToString());
                logger.Trace("DirectoryChanged - NodeID (nodeID.ToString): " + nodeID.ToString());
                logger.Trace("DirectoryChanged - NodeID (strImageNum): " + strImageNum);
                logger.Debug("DirectoryChanged - assembledImageFilename: " + assembledImageFilename);

                // Throws if the node has no totalDigits key. A node reaching this point was found
                // in deviceList, which OnStart built from these keys.
                int totalDigits = int.Parse(ConfigurationManager.AppSettings["device.nodeID"+nodeID.ToString()+".totalDigits"]);
                logger.Debug("DirectoryChanged - totalDigits: " + totalDigits.ToString());

                // One string per digit position, left to right as configured; they are
                // concatenated into the reading at the end.
                string[] analysisResultPath = new string[totalDigits];

                
                if (imageNum == 0)
                {
                    TALVITRA_Odemeter_Report report = new TALVITRA_Odemeter_Report();

                    float[,] classificationArray = new float[totalDigits,10];
                    
                    // Read Config File Values per NodeID - digit centers
                    int[] centerX = Array.ConvertAll(ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".centerX"].Split(','), s => int.Parse(s));
                    // centerX and centerY, and gamma below, are comma-separated lists indexed by
                    // digit position, so each needs at least totalDigits entries. The centres are
                    // pixel coordinates in the assembled image.
                    int[] centerY = Array.ConvertAll(ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".centerY"].Split(','), s => int.Parse(s));

                    logger.Debug("DirectoryChanged - nodeID: " + nodeID.ToString() + ", X Centers: " + String.Join(",", centerX));
                    logger.Debug("DirectoryChanged - nodeID: " + nodeID.ToString() + ", Y Centers: " + String.Join(",", centerY));

                    // Variables to determine if blank digits are found
                    int blankCheckReturn = 0;
                    string digitPGMFile = "";
                    string digitPGMDirectory = ConfigurationManager.AppSettings["digitPGMDirectory"];
                    
                    string processedFile = "";

                    // Extraction dimensions
                    string digitColumns = ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".digitColumns"];
                    string digitRows = ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".digitRows"];

                    // Size of the window cut around each centre; ExtractDigitPGM shifts the window
                    // so it stays inside the image.
                    int iDigitColumns = int.Parse(digitColumns);
                    int iDigitRows = int.Parse(digitRows);
                    logger.Debug("DirectoryChanged - ExtractWidth, ExtractHeight: "+iDigitColumns.ToString()+","+iDigitRows.ToString());

                    // Read the pixel values of the assembled image
                    string fullFilenameEnhmt = assembledImageDirectory + assembledImageFilename;
                    (imgWidth, imgHeight, imgScale, pixValues) = PgmLoadFromFile(fullFilenameEnhmt);
                    // pixValues is indexed [row, column]; the first pixel appears only in the log.
                    message = "width: " + imgWidth.ToString() + "; height: " + imgHeight.ToString() + "; maxScale: " + imgScale.ToString() + "; First Pix Value: " + pixValues[0,0];
                    logger.Trace("DirectoryChanged - Extracted data from PgmLoadFromFile" + message);

                    int blankDigitIndicator = 0;

                    classificationArray = new float[totalDigits,10];

                    string digitPGMFilePath = digitPGMDirectory + digitPGMFile;

                    
                    // Read gamma, resizeCols and resizeRows in Config File per NodeID 
                    double[] inputGammaArray = Array.ConvertAll(ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".gamma"].Split(','), double.Parse);
                    logger.Debug("DirectoryChanged - nodeID: " + nodeID.ToString() + ", Gamma: " + String.Join(",", inputGammaArray));

                    string targetCols = ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".resizeCols"];
                    string targetRows = ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".resizeRows"];

                    // Every digit is resized to this size in ProcessPGM before classification,
                    // whatever the extraction window was.
                    int iCols = int.Parse(targetCols);
                    int iRows = int.Parse(targetRows);
                    
                    int digitBrightPixels = 0;
                    int[] brightPixArray = new int[totalDigits];

                    double decimalsCorrection;
                    float finalTruncatedResult;
                    int hardwareErrorCode;
                    
                    // Each pass writes files into digitPGMDirectory: the raw cut-out and its
                    // edge-filtered copy, plus the resized and gamma-corrected versions when the
                    // digit is classified.
                    for (int digitNum = 0; digitNum < totalDigits; digitNum++)
                    {
                        logger.Debug("DirectoryChanged - Starting analysis loop: " + digitNum.ToString());
                        
                        (digitPGMFile, _) = ExtractDigitPGM(pixValues, assembledImageFilename, digitPGMDirectory, cols, rows, nodeID, totalDigits, digitNum, centerX[digitNum], centerY[digitNum], iDigitColumns, iDigitRows);
                        digitPGMFilePath = digitPGMDirectory + digitPGMFile;

                        (blankCheckReturn, blankDigitIndicator, digitBrightPixels) = BlankDigitCheck(nodeID, digitNum, digitPGMFilePath);
                        logger.Debug("DirectoryChanged - BlankDigitCheck Returned Value: " + blankCheckReturn.ToString());
                        brightPixArray[digitNum] = digitBrightPixels;
                       
                        // A fresh ten-slot array per digit, filled only when the digit goes to the
                        // classifier.
                        analysisResult = new float[10];
                       
                        // The last digit is always analysed
                        if (blankCheckReturn == 0 && digitNum != totalDigits - 1)
                        {
                            // The blank digit's fixed scores below go through the rollover pass
                            // exactly like classifier output, so a blank always reads as a
                            // confident 0.
                            logger.Debug("DirectoryChanged - Blank detected.  Skipped digit analysis.");
                            // pass the masked value into the classification array (therefore it will not go through the digitAnalysis() function call)   
                            classificationArray[digitNum, 0] = 1;
                            for (int i = 1; i < 10; i++)
                            { classificationArray[digitNum, i] = 0;}
                            
                        }
                        else 
                        {
                            if (blankCheckReturn == 1 || digitNum == totalDigits - 1)
                            {
                                // We can do a digit analysis
                               (processedFile) = ProcessPGM(digitPGMDirectory, digitPGMFilePath, iCols, iRows, inputGammaArray[digitNum]);
                                logger.Trace("DirectoryChanged - processedFile: "+ processedFile);
                                logger.Trace("DirectoryChanged - digitPGMFile: " + digitPGMFilePath);
                                

                                // digitAnalysis gets the gamma-corrected file, whose bare name
                                // ProcessPGM returns, joined to the digit directory.
                                IntPtr resultPointer = digitAnalysis(modelFolder, digitPGMDirectory + processedFile);
                                logger.Debug("DirectoryChanged - Finished digit analysis");

                                // put pointer value into float array
                                Marshal.Copy(resultPointer, analysisResult, 0, 10);

                                for (int i = 0; i < 10; i++)
                                { classificationArray[digitNum, i] = analysisResult[i]; }

                            }
                            else
                            {
                                logger.Error("DirectoryChanged - This should never happen. blankCheckReturn gave unknown reading");
                            }
                        }
                    } // End digit loop
                    
                    // Carry flag between neighbouring digits. It is set when a digit is judged to
                    // have rolled from 9 to 0, so the digit to its left, processed next, takes the
                    // higher of its two candidates.
                    bool isPreviousDigitLarger = false;

                    // Handle rollover cases, starting from the last digit
                    for (int digitNum = totalDigits - 1; digitNum >= 0; digitNum--)
                    {
                        float[] confidenceArray = new float[10];
                        for (int i = 0; i < 10; i++)
                            confidenceArray[i] = classificationArray[digitNum, i];


                        float currMax_val = confidenceArray.Max();
                        // IndexOf returns the first index on ties, so equal top scores resolve to
                        // the smaller digit value.
                        int currMax_index = Array.IndexOf(confidenceArray, currMax_val);
                        int nextNum_index = (currMax_index + 1) % confidenceArray.Length;
                        // The C# remainder keeps the dividend's sign, so for a maximum at 0 this
                        // gives -1, and the next line adds 10 to reach 9. The neighbours are
                        // cyclic: for index 9, next is 0 and prev is 8.
                        int prevNum_index = (currMax_index - 1) % confidenceArray.Length;

                        if (prevNum_index < 0) prevNum_index += confidenceArray.Length;

                        logger.Debug("DirectoryChanged - index (max, next, prev): " + digitNum.ToString() + " (" + currMax_index.ToString() + ", "+ nextNum_index.ToString() + ", "+ prevNum_index.ToString()+")");

                        // A neighbour counts as a competing reading when its score is above 45% of
                        // the top score and above the other neighbour's. Example: 0.6 at 9, 0.35
                        // at 0 and 0.05 at 8 give 0.35 > 0.27 and 0.35 > 0.05. With the maximum at
                        // 9 the digit becomes 0 and the carry flag is set.
                        if ((confidenceArray[nextNum_index] > 0.45 * confidenceArray[currMax_index]) && confidenceArray[nextNum_index] > confidenceArray[prevNum_index])
                        {
                            // 9-0 Roll over case. Original index=9, but next digit is higher - take the 0th index
                            if (currMax_index == 9)
                            {
                                logger.Debug("DirectoryChanged - max_index = 9: 9-0 rollover -> picking 0 (next_index).");
                                analysisResultPath[digitNum] = nextNum_index.ToString();
                                isPreviousDigitLarger = true;

                            }
                            else if (isPreviousDigitLarger)
                            {
                                // Example: the maximum is 3 and 4 scores 0.3 against 0.5. If the
                                // digit to the right rolled over, 4 is taken; otherwise the next
                                // branch keeps 3. The flag is cleared either way.
                                logger.Debug("DirectoryChanged - upper digit carryover - picked higher number.");
                                analysisResultPath[digitNum] = nextNum_index.ToString();
                                isPreviousDigitLarger = false;
                            }
                            else
                            {
                                logger.Debug("DirectoryChanged - normal - picked max_index.");
                                analysisResultPath[digitNum] = currMax_index.ToString();
                                isPreviousDigitLarger = false;
                            }
                        }
                        else if ((confidenceArray[prevNum_index] > 0.45 * confidenceArray[currMax_index]) && confidenceArray[prevNum_index] > confidenceArray[nextNum_index])
                        {
                            // 0-9 Roll under case (Previous digit is higher)
                            if (prevNum_index == 9)
                            {
                                // Here the lower neighbour is the strong one. When it is 9, the
                                // maximum is 0; the 0 is kept and the carry flag is still set,
                                // just as a 9 read as 0 is handled above. In the other two cases
                                // the maximum is kept as well.
                                logger.Debug("DirectoryChanged - prev_index = 9: 9-0 rollover -> picking 0 (max_index)");
                                analysisResultPath[digitNum] = currMax_index.ToString();
                                isPreviousDigitLarger = true;

                            }
                            else if (isPreviousDigitLarger)
                            {
                                logger.Debug("DirectoryChanged - upper digit carryover - picked higher number (max_index).");
                                analysisResultPath[digitNum] = currMax_index.ToString();
                                isPreviousDigitLarger = false;
                            }
                            else
                            {
                                logger.Debug("DirectoryChanged - normal - picked max_index.");
                                analysisResultPath[digitNum] = currMax_index.ToString();
                                isPreviousDigitLarger = false;
                            }
                        }
                        else
                        {
                            // With no strong neighbour the top score wins and the carry flag keeps
                            // its value, so a set flag can pass over a confidently read digit to
                            // the next one on the left.
                            analysisResultPath[digitNum] = currMax_index.ToString();
                        }

                        string digitConfidence = string.Join(" ", confidenceArray);

                        
                        logger.Info("DirectoryChanged - Analysis result - Digit Index: " + digitNum.ToString() +" - Digit value: "+analysisResultPath[digitNum]+ " - Confidence Array: " + digitConfidence);
                        analysisLogger.Info("File: " + assembledImageFilename + " - Index: " + digitNum.ToString() + " - Digit value: " + analysisResultPath[digitNum] + " - BrightPixCount: " + brightPixArray[digitNum].ToString() + " - Confidence Array: " + digitConfidence);
                    }

                    // Moves the processed files out of the working directories.
                    ArchiveProcessedFiles(nodeID, strImageNum, incomingFilesDirectory, assembledImageDirectory, digitPGMDirectory, processedDirectory, assembledImageFilename, imageArchiveDirectory);
                    

                    // m_MaskLastDigit is false above, so this block is skipped as written. When
                    // on, it writes the counter into the first two positions, e.g. frameCount 42
                    // gives 4 and 2 and advances to 43, and 99 wraps to 0; it needs at least two
                    // digits.
                    if (m_MaskLastDigit)
                    {
                        logger.Debug("DirectoryChanged - frameCount (current): " + GlobalVariables.frameCount.ToString());
                        analysisResultPath[0] = (GlobalVariables.frameCount / 10).ToString();
                        analysisResultPath[1] = (GlobalVariables.frameCount % 10).ToString();
                        GlobalVariables.frameCount = GlobalVariables.frameCount < 99 ? GlobalVariables.frameCount + 1 : 0;
                        logger.Debug("DirectoryChanged - frameCount (next): " + GlobalVariables.frameCount.ToString());
                    }

                    // From result array to final result
                    logger.Trace("DirectoryChanged - finalResultArray string concat: " + string.Concat(analysisResultPath));
                    // Example: digits 0, 1, 2, 3, 4 concatenate to 01234, which parses as 1234, so
                    // leading zeros vanish. int.Parse throws for more than ten digits or values
                    // above int.MaxValue.
                    int finalResult = int.Parse(string.Concat(analysisResultPath));
                    logger.Debug("DirectoryChanged - finalResult: " + finalResult.ToString());
                    

                    // Remain compatible with the original gridservice
                    decimalsCorrection = double.Parse(ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".decimals"]);
                    // Scales by the node's configured number of decimals: 1234 with decimals 1
                    // becomes 1234 / 10 = 123.4, held as a float.
                    finalTruncatedResult = finalResult / (float)(Math.Pow(10, decimalsCorrection));
                    hardwareErrorCode = 0;

                    logger.Info("DirectoryChanged - Final Result: NodeID {0}, Timestamp {1}, Reading {2}, Error Code {3}", nodeID, fileTimeStamp, finalTruncatedResult, hardwareErrorCode.ToString());

                    report.NodeID = nodeID;
                    report.Reading = finalTruncatedResult;
                    report.ErrorCode = (byte)hardwareErrorCode;
                    report.RXPercent = 100;
                    report.Sequence = 0;
                    // Values above 127 are read as a signed byte, e.g. 200 gives 200 - 256 = -56.
                    // Smaller values are negated, e.g. 60 gives -60, so any nonzero RSSI is stored
                    // as negative.
                    report.RSSI = rssi > 127 ? (short) (rssi - 256) : (short) (rssi * -1);
                    // The byte cast keeps only values from 0 to 255 intact.
                    report.Battery = (byte) batteryLevel;

                    // writeDB is always true here, so every reading is sent. WriteResultToDatabase
                    // logs and swallows its own errors, so a failed write does not stop this
                    // event.
                    if (writeDB)
                    {
                        this.WriteResultToDatabase(report);
                        logger.Info("Using database mode - write to DB");
                    }
                    else
                    {
                        logger.Info("Not using database mode - not writing to DB");
                    }
                }

                readyToAssemble = false;

            }

        }


        // Contrast stretch, resize and gamma correction of a single digit image.
        private string ProcessPGM(string directory, string inputFile, int cols, int rows, double gamma)
        {
            // Returns only the file name of the final gamma-corrected image, and the caller
            // prepends the directory. Example: input X_3.pgm produces X_3_resized.pgm and then
            // X_3_resized_gamma.pgm, both in directory.
            byte[,] pixValues =  PgmLoadFromFile(inputFile).Item4;

            // GetLength(0) is the row count because PgmLoadFromFile fills the array as [row,
            // column].
            int h = pixValues.GetLength(0);
            int w = pixValues.GetLength(1);

            
            int raster = 0;

            logger.Trace("ProcessPGM - Processing file: "+ inputFile);

            // Flattens the image row by row into one array, the layout ByteToGrayBitmap reads.
            byte[]  byteArray = new byte[w * h];
            byte[]  yArray = new byte[w * h];

            for (var i = 0; i < h; i++)
            {
                for (var j = 0; j < w; j++)
                {
                    byteArray[raster] = pixValues[i,j];
                    yArray[raster] = Convert.ToByte(j);
                    raster++;
                }
            }

            logger.Trace("ProcessPGM - ByteToGrayBitmap");

            Bitmap bmp = this.ByteToGrayBitmap(byteArray, w, h);

            logger.Trace("ProcessPGM - Contrast Stretch");
            Bitmap bmp2 = this.ContrastStretch(bmp);
            // The intermediate bitmaps use fixed names, so each call overwrites the previous
            // digit's copies; only the PGM files are kept per digit.
            bmp2.Save(directory + "contrast.bmp", ImageFormat.Bmp);

            logger.Trace("ProcessPGM - Resize Image");

            Bitmap bmp3 = this.ResizeImage(bmp2, cols, rows);
            bmp3.Save(directory + "resize.bmp", ImageFormat.Bmp);

            logger.Trace("ProcessPGM - Save resized file");

            // Saving to {x}_resized.pgm file
            string resizedFileName = Path.GetFileNameWithoutExtension(inputFile);
            resizedFileName += "_resized.pgm";
            // Saved before gamma correction because GammaCorrection draws into the bitmap it is
            // given, which changes bmp3.
            this.ImageToPGM(directory + resizedFileName, bmp3);


            logger.Trace("ProcessPGM - Gamma correction");
            
            Bitmap bmp4 = this.GammaCorrection(bmp3, gamma);
            bmp4.Save(directory + "test_gamma.bmp", ImageFormat.Bmp);

            logger.Trace("ProcessPGM - Save gamma file");

            string gammaFileName = Path.GetFileNameWithoutExtension(resizedFileName);
            gammaFileName += "_gamma.pgm";
                
            this.ImageToPGM(directory + gammaFileName, bmp4); //send gamma corrected image

            logger.Trace("ProcessPGM - Finished Processing");

            // File to classify
            return gammaFileName;
        }


        // convert raw bytes into an 8 bit grayscale bitmap
        private Bitmap ByteToGrayBitmap(Byte[] rawBytes, int width, int height)
        {
            // An 8-bit indexed bitmap stores palette indices, so the palette is set to 256 grays
            // with index i as RGB (i, i, i), and each byte shows as that gray.
            Bitmap bmp = new Bitmap(width, height, PixelFormat.Format8bppIndexed);
            ColorPalette pal = bmp.Palette;
            for (int i = 0; i < 256; i++)
            {
                pal.Entries[i] = Color.FromArgb(255, i, i, i);
            }
            // The Palette property hands out a copy, so the edited palette has to be assigned back
            // to take effect.
            bmp.Palette = pal;

            Rectangle dimension = new Rectangle(0, 0, width, height);
            BitmapData picturedata = bmp.LockBits(dimension, ImageLockMode.WriteOnly, bmp.PixelFormat);
            IntPtr pixelStartAddress = picturedata.Scan0;
            // Locked rows are padded to Stride bytes, a multiple of four; e.g. width 30 has stride
            // 32. Each row is copied to its own offset, and the two pad bytes stay zero.
            int totalBytes = picturedata.Stride * bmp.Height;
            Byte[] customIndexedBytes = new byte[totalBytes];
            for (int row = 0; row < bmp.Height; row++)
            {
                int rowLocation = picturedata.Stride * row;
                for (int col = 0; col < bmp.Width; col++)
                {
                    customIndexedBytes[rowLocation + col] = rawBytes[(row * bmp.Width + col)];
                }
            }
            // The whole padded buffer is copied in one call, and UnlockBits then commits it to the
            // bitmap.
            System.Runtime.InteropServices.Marshal.Copy(customIndexedBytes, 0, pixelStartAddress, totalBytes);

            bmp.UnlockBits(picturedata);

            return bmp;
        }

        /// <summary>
        /// Draws the whole source into a new 32-bit bitmap of the target size with bicubic
        /// interpolation; the aspect ratio follows the target, not the source.
        /// </summary>
        private Bitmap ResizeImage(Image image, int width, int height)
        {
            var destRect = new Rectangle(0, 0, width, height);
            var destImage = new Bitmap(width, height);

            if (image.HorizontalResolution > 0) destImage.SetResolution(image.HorizontalResolution, image.VerticalResolution); // new bitmaps have 0 dpi on Mono (libgdiplus)

            using (var graphics = Graphics.FromImage(destImage))
            {
                graphics.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy;
                graphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
                graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;

                using (var wrapMode = new ImageAttributes())
                {
                    // TileFlipXY makes interpolation sample mirrored pixels past the edges instead
                    // of empty ones, which keeps the outer rows and columns from darkening.
                    wrapMode.SetWrapMode(System.Drawing.Drawing2D.WrapMode.TileFlipXY);
                    graphics.DrawImage(image, destRect, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, wrapMode);
                }
            }

            return destImage;
        }

        /// <summary>
        /// The colour matrix is the identity (brightness 1, offset 0), so only SetGamma changes
        /// values. The image is drawn onto itself, so the input bitmap is modified, and a new copy
        /// of it is returned.
        /// </summary>
        private Bitmap GammaCorrection(Image image, double gamma)
{
            float correction = 1f;
            float outputBrightness = 1f;
            float offset = correction - 1f;

            float[][] newColorMatrix ={
                    new float[]{outputBrightness,0, 0, 0, 0},
                    new float[]{0, outputBrightness, 0, 0, 0},
                    new float[]{0, 0, outputBrightness, 0, 0},
                    new float[]{0, 0, 0, 1.0f, 0},
                    new float[]{offset, offset, offset, 0, 1}};

            ImageAttributes attributes = new ImageAttributes();

            attributes.ClearColorMatrix();
            attributes.SetColorMatrix(new ColorMatrix(newColorMatrix), ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
            // The gamma value comes per digit from the node's gamma list in configuration.
            attributes.SetGamma((float)gamma, ColorAdjustType.Bitmap);

            Graphics g = Graphics.FromImage(image);
            g.DrawImage(image, new Rectangle(0, 0, image.Width, image.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes);
            g.Dispose();

            return new Bitmap(image);
        }



        /// <summary>
        /// Maps the darkest 2% and brightest 1% of pixels (by default) to 0 and 255 and stretches
        /// the range between them linearly. Uses pointers, so the project must allow unsafe code.
        /// </summary>
        Bitmap ContrastStretch(Bitmap srcImage, double blackPointPercent = 0.02, double whitePointPercent = 0.01)
        {
            // Lock the source bitmap for reading.
            BitmapData srcData = srcImage.LockBits(new Rectangle(0,
                0, srcImage.Width, srcImage.Height),
                ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);

            // Full-sized temporary Bitmap.
            Bitmap finalImg = new Bitmap(srcImage.Width, srcImage.Height);

            // Lock the full-sized bitmap for writing.
            BitmapData finalImgData = finalImg.LockBits(new Rectangle(0,
                    0, finalImg.Width, finalImg.Height),
                    ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);

            // Bytes per row of the source image.
            int srcScan0 = srcData.Stride;
            // Address of the first pixel of the source image.
            IntPtr srcScan = srcData.Scan0;
            // Address of the first pixel of the final image.
            IntPtr finalImgScan = finalImgData.Scan0;

            // The histogram uses one channel, the first byte of each 32-bit pixel (blue in GDI+
            // byte order); for the gray images used here all colour channels are equal.
            int[] imgHisto = new int[256];

            unsafe
            {
                byte* sourcePtr = (byte*)srcScan;

                // Build the histogram
                for (int y = 0; y < srcImage.Height; y++)
                {
                    for (int x = 0; x < srcImage.Width; x++)
                    {
                        imgHisto[sourcePtr[y * srcScan0 + x * 4]]++;
                    }
                }

                int totalPixelCount = srcImage.Width * srcImage.Height;
                int blackStretchCutoff = 0;
                // Example for a 40 x 60 digit of 2400 pixels: the black cutoff count is 48 and the
                // white one 24. Each loop stops at the first gray level where the running count
                // from its end exceeds that count.
                double blackPixelCutoff = totalPixelCount * blackPointPercent;
                int cutCnt = 0;
                //black stretch cutoff computation
                while (blackStretchCutoff < 255)
                {
                    cutCnt = cutCnt + imgHisto[blackStretchCutoff];
                    if (cutCnt > blackPixelCutoff) { break; }
                    blackStretchCutoff++;
                }

                int whiteStretchCutoff = 255;
                double whitePixelCutoff = (totalPixelCount) * whitePointPercent;
                cutCnt = 0;
                while (whiteStretchCutoff > 0)
                {
                    cutCnt = cutCnt + imgHisto[whiteStretchCutoff];
                    if (cutCnt > whitePixelCutoff) { break; }
                    whiteStretchCutoff--;
                }
                // Example: cutoffs 40 and 200 give 255 / 160 = 1.59375, so gray 120 maps to 80 x
                // 1.59375 = 127.5, which rounds to even as 128. Gray 30 falls below 0 and is
                // clamped to 0.
                double stretchFactor = 255.0 / (whiteStretchCutoff - blackStretchCutoff);

                byte* finalImgPtr = (byte*)finalImgScan;

                // Begin Histo Stretch
                for (int y = 0; y < srcImage.Height; y++)
                {
                    for (int x = 0; x < srcImage.Width; x++)
                    {
                        // Source and destination offsets are the same because both are locked as
                        // 32bpp ARGB at the same size, so their strides match.
                        int pos = y * srcScan0 + x * 4;
                        byte value = (byte)(Clamp(Math.Round((sourcePtr[pos] - blackStretchCutoff) * stretchFactor),0,255));
                        finalImgPtr[pos] = value;
                        finalImgPtr[pos + 1] = value;
                        finalImgPtr[pos + 2] = value;
                        // The gray value goes into all three colour bytes and alpha is set to
                        // opaque.
                        finalImgPtr[pos + 3] = 255;
                    }
                }
            }
            // Unlock the bitmaps.
            srcImage.UnlockBits(srcData);
            finalImg.UnlockBits(finalImgData);

            return finalImg;

        }

        /// <summary>
        /// Keeps the stretched value inside the byte range before the cast in ContrastStretch.
        /// </summary>
        double Clamp(double val, double min, double max) { return Math.Min(Math.Max(val, min), max); }


        // Writes the red channel of a bitmap as a binary PGM file
        void ImageToPGM(string outputPGM, Bitmap inputImage)
        {

            ImageConverter converter = new ImageConverter();
            int width = inputImage.Width;
            int height = inputImage.Height;
            int maxGreyVal = 255; // Maximum grey value
            int imgSize = height * width;
            byte[] byteArray = new byte[imgSize];

            // WriteAllText replaces any existing file, so the header starts fresh; the appends and
            // the stream below add to it.
            File.WriteAllText(outputPGM, "P5" + "\n"); // P5 = binary grayscale PGM
            File.AppendAllText(outputPGM, width.ToString() + " " + height.ToString() + "\n"); // width height
            File.AppendAllText(outputPGM, maxGreyVal.ToString() + "\n"); // maxGreyVal

            // Writing the image bytes in PGM format.
            using (FileStream fs = new FileStream(outputPGM, FileMode.Append))
            {
                for (int i = 0; i < height; i++)
                {
                    for (int j = 0; j < width; j++)
                    {
                        // Only the red byte is written, which equals the gray level for the gray
                        // bitmaps produced here. Rows go top to bottom, the order PgmLoadFromFile
                        // reads back.
                        fs.WriteByte(inputImage.GetPixel(j, i).R);
                    }
                }
            }
        }

        // Edge filter on a digit image; a digit is detected if there are enough bright edge pixels.
        private (int, int, int) BlankDigitCheck(int nodeID, int digitPosition, string file)
        {
            logger.Debug("BlankDigitCheck - Input file: " + file);

            int imgWidth, imgHeight, imgScale;
            byte[,] pixValues;
            (imgWidth, imgHeight, imgScale, pixValues) = PgmLoadFromFile(file);

            string outputDirectory = ConfigurationManager.AppSettings["digitPGMDirectory"];
            
            // The filtered image sits next to the digit files as <name>_filtered.pgm. It is two
            // pixels smaller in each dimension because border pixels have no full 3x3
            // neighbourhood.
            string outputFilename = Path.GetFileNameWithoutExtension(file) + "_filtered.pgm";
            string filteredPath = outputDirectory +outputFilename;

            File.AppendAllText(filteredPath, "P5" + "\n"); // P5 = binary grayscale PGM
            File.AppendAllText(filteredPath, (imgWidth-2).ToString() + " " + (imgHeight-2).ToString() + "\n"); // width height
            File.AppendAllText(filteredPath, "255" + "\n"); // maxGreyVal

            string pixValueThresholdString = ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".brightValueThreshold"];
            string pixCountThresholdString = ConfigurationManager.AppSettings["device.nodeID" + nodeID.ToString() + ".brightCountThreshold"];

            // Holds the 3x3 neighbourhood in row order, with index 4 as the centre pixel.
            int[] edgearray = new int[9];
            
            int brightPix = 0;
            
            int pixValueThreshold = int.Parse(pixValueThresholdString); 
            int pixCountThreshold = int.Parse(pixCountThresholdString); 
            logger.Trace("BlankDigitCheck - pixValueThreshold: " + pixValueThreshold.ToString() + " , pixCountThreshold: " + pixCountThreshold.ToString());

            int darkPix = 0;
            // darkPix is only counted for the log and does not affect the result.
            int darkThreshold = 50;
            int dotProduct = 0;

            using (FileStream fs = new FileStream(filteredPath, FileMode.Append))
            {
                for (int i = 1; i < imgHeight-1; i++)
                {
                    for (int j = 1; j < imgWidth-1; j++)
                    {
                        edgearray[0] = pixValues[i-1, j-1];
                        edgearray[1] = pixValues[i-1, j];
                        edgearray[2] = pixValues[i-1, j+1]; 
                        edgearray[3] = pixValues[i, j-1];
                        edgearray[4] = pixValues[i, j];
                        edgearray[5] = pixValues[i, j+1];
                        edgearray[6] = pixValues[i+1, j-1];
                        edgearray[7] = pixValues[i+1, j];
                        edgearray[8] = pixValues[i+1, j+1];
                        
                        // Horizontal gradient with weights 3, 10, 3 on the left column and -3,
                        // -10, -3 on the right; the middle column is ignored. Example: left column
                        // all 200 and right column all 0 give 16 x 200 = 3200, clamped to 255.
                        // Uniform areas give 0, and edges brighter on the right go negative and
                        // are clamped to 0.
                        dotProduct = edgearray[0]*3 + edgearray[2]*-3 + edgearray[3]*10 + edgearray[5]*-10 + edgearray[6]*3 + edgearray[8]*-3;
                        
                        if (dotProduct<0) { dotProduct = 0;}
                        else if (dotProduct>255) { dotProduct = 255; }
                        fs.WriteByte(Convert.ToByte(dotProduct));
                        // Only edge pixels above the node's brightValueThreshold count toward the
                        // decision.
                        if (dotProduct > pixValueThreshold) { brightPix++; }
                        if (dotProduct < darkThreshold) { darkPix++; }
                    }
                }
            }

            int detectThisDigit = 0;
            // The digit is kept only when strictly more than brightCountThreshold pixels pass. The
            // second return value is always 0, and the third is the bright count, which the caller
            // logs per digit.
            if (brightPix > pixCountThreshold) { detectThisDigit = 1; } //if there are enough edges
            else { detectThisDigit = 0; }// NOT ENOUGH EDGES - DO NOT DETECT AND MASK
            logger.Debug("BlankDigitCheck - Number of (bright pix, dark pix): (" + brightPix.ToString()+", "+darkPix.ToString() + ")");

            return (detectThisDigit,0,brightPix);
        }

        private (string, int, int) ResizePGM(string incomingFile, double scaleFactor)
        {
            string resizedFile = "";
            int width = 0;
            int height = 0;

            return (resizedFile, width, height);
        }



        // File name: nodeID_imageType_imageNumber_fragmentNumber_rasterLength_battery_rssi_imageTotalBytes_timestamp
        private static bool IsFragmentName(string name)
        {
            // Example: 1000_00_05_00_80_90_200_4800_123456789 has nine numeric parts and passes. A
            // last part carrying an extension such as .bin fails the long parse, and names with
            // fewer than nine parts are rejected, so such files are never treated as fragments.
            string[] parts = name.Split('_');
            return parts.Length >= 9 && parts.Take(8).All(s => int.TryParse(s, out _)) && long.TryParse(parts[8], out _);
        }

        // Checks whether all fragments of an image have been received; archives old and duplicate fragments.
        private (bool, int) CheckAllFragmentsReceived(string fragmentPath, string incomingPath, string archiveDirectory, out int batteryLevel, out int rssi)
        {
            int imageType;
            int rasterLength;
            bool readyToAssemble;

            // Timeout for old fragments, in 100-ns intervals
            long testTimeStamps = long.Parse(ConfigurationManager.AppSettings["oldFilesTimeoutMinutes"]) * 60 * 1000 * 1000 * 10;

            int nodeID, imageNumber, fragmentNumber, imageTotalBytes;
            string nodeIDstr, imageTypeStr, imageNumberStr, fragmentNumberStr;
            long timestamp;

            // File name: nodeID_imageType_imageNumber_fragmentNumber_rasterLength_battery_rssi_imageTotalBytes_timestamp
            string[] parsedSplit = Path.GetFileName(fragmentPath).Split('_');
            // Invalid names return early with zero battery and RSSI, since out parameters must be
            // assigned on every path.
            if (!IsFragmentName(Path.GetFileName(fragmentPath)))
            {
                logger.Error("CheckAllFragmentsReceived - Unexpected file name: " + Path.GetFileName(fragmentPath));
                batteryLevel = 0;
                rssi = 0;
                return (false, 0);
            }
            string  assembledImageFilename= "";

            //  Parse file-name
            nodeIDstr = parsedSplit[0];
            imageTypeStr = parsedSplit[1];
            imageNumberStr = parsedSplit[2];
            fragmentNumberStr = parsedSplit[3];

            nodeID = int.Parse(parsedSplit[0]);
            imageType = int.Parse(parsedSplit[1]);
            imageNumber = int.Parse(parsedSplit[2]);
            fragmentNumber = int.Parse(parsedSplit[3]);
            rasterLength = int.Parse(parsedSplit[4]);
            batteryLevel = int.Parse(parsedSplit[5]);
            rssi = int.Parse(parsedSplit[6]);
            imageTotalBytes = int.Parse(parsedSplit[7]);
            timestamp = long.Parse(parsedSplit[8]);

            string message = "CheckAllFragmentsReceived - Parsed variables from filename - nodeID: " + nodeID.ToString() + "; imageType: " + imageType.ToString() + "; imageNumber: " + imageNumber.ToString() + "; fragmentNumber: " + fragmentNumber.ToString() + "; rasterLength: " + rasterLength.ToString() + "; batteryLevel: " + batteryLevel.ToString() + "; rssi: " + rssi.ToString() + "; imageTotalBytes: " + imageTotalBytes.ToString() + "; timestamp: " + timestamp.ToString();
            logger.Trace(message);

            // The first fragment carries initialPayloadBytes, every further fragment secondaryPayloadBytes.
            string initialPayloadBytes = ConfigurationManager.AppSettings["initialPayloadBytes"];
            string secondaryPayloadBytes = ConfigurationManager.AppSettings["secondaryPayloadBytes"];
            double dTotalBytes = Convert.ToDouble(imageTotalBytes);

            logger.Trace("CheckAllFragmentsReceived - dTotalBytes: " + dTotalBytes.ToString());
            logger.Trace("CheckAllFragmentsReceived - initialPayloadBytes: " + initialPayloadBytes);
            logger.Trace("CheckAllFragmentsReceived - secondaryPayloadBytes: " + secondaryPayloadBytes);

            int initPayload = int.Parse(initialPayloadBytes);
            int secPayload = int.Parse(secondaryPayloadBytes);

            logger.Trace("CheckAllFragmentsReceived - initPayload: " + initPayload.ToString());
            logger.Trace("CheckAllFragmentsReceived - secPayload: " + secPayload.ToString());

            // Example: 4800 total bytes, 500 in the first fragment and 1000 in each further one
            // give (4800 - 500) / 1000 = 4.3, which rounds up to 5, plus the first makes 6. A
            // total just below the first payload gives a quotient between -1 and 0, which rounds
            // to 0 and yields 1; larger shortfalls give 0 or less and fail the check below.
            double temp = (dTotalBytes - initPayload) / secPayload;
            logger.Trace("CheckAllFragmentsReceived - temp: " + temp.ToString());

            //Round
            int totalExpectedFragments = ((int)Math.Ceiling(temp) + 1); // include first one
            logger.Trace("CheckAllFragmentsReceived - Total Expected Fragments: " + totalExpectedFragments.ToString());

            // Also guards the later division by rasterLength in ReconstructImage.
            if (totalExpectedFragments < 1 || rasterLength <= 0)
            {
                logger.Error("CheckAllFragmentsReceived - Invalid image size in file name: " + Path.GetFileName(fragmentPath));
                return (false, totalExpectedFragments);
            }

            //1D Array initilaized with 0s , dim = totalExpectedFragments
            int[] allFragmentsReceived = new int[totalExpectedFragments];
            int[] duplicateFragments = new int[totalExpectedFragments];

            for (int i = 0; i < totalExpectedFragments; i++)
            {
                allFragmentsReceived[i] = 0;
                duplicateFragments[i] = 0;
            }

            // The pattern only requires the name to start with the node ID text, so node 10 also
            // finds files of node 100; the second loop compares node IDs exactly.
            string searchString = nodeIDstr + "*.*";
            logger.Trace("CheckAllFragmentsReceived - Searching for these files: " + searchString);

            // Move fragments that are older than the timeout to the archive
            foreach (string fragment in Directory.GetFiles(incomingPath, searchString))
            {
                logger.Trace("CheckAllFragmentsReceived - Found file: " + fragment);

                assembledImageFilename = Path.GetFileName(fragment);
                if (!IsFragmentName(assembledImageFilename))
                {
                    continue;
                }
                long fileTimeStamp = long.Parse(assembledImageFilename.Split(new[] { '_' }).ToArray()[8]);
                logger.Trace("CheckAllFragmentsReceived - file: " + assembledImageFilename + ", fileTimestamp: " + fileTimeStamp.ToString());
                // testTimeStamps is the timeout in ticks, e.g. 30 minutes gives 30 x 60 x
                // 10,000,000 = 18,000,000,000, computed in long. Age is measured against the
                // triggering fragment's own timestamp, not the clock, so a fragment is moved only
                // when one more than the timeout newer arrives.
                if (testTimeStamps < (timestamp - fileTimeStamp))
                {
                    // A failed move is logged and the file stays where it is, so the second
                    // listing below still counts it.
                    try
                    {
                        File.Move(fragment, archiveDirectory + assembledImageFilename);
                        logger.Trace("CheckAllFragmentsReceived - Moved old incomplete fragment file " + fragment + " to " + archiveDirectory + assembledImageFilename);
                    }
                    catch (Exception e)
                    {
                        logger.Error(e.ToString());
                    }
                }
            }


            // Another fragment search starts...
            foreach (string fragment in Directory.GetFiles(incomingPath, searchString))
            {
                logger.Trace("CheckAllFragmentsReceived - Found file: " + fragment);

                string[] fragmentFilenameSplit = Path.GetFileName(fragment).Split('_');
                if (!IsFragmentName(Path.GetFileName(fragment)))
                {
                    continue;
                }

                string fragmentNodeID = fragmentFilenameSplit[0];
                string fragmentImageType = fragmentFilenameSplit[1];
                string fragmentImageNumber = fragmentFilenameSplit[2];
                string fragmentFragmentNumber = fragmentFilenameSplit[3];

                bool nodeIDMatching = String.Equals(nodeIDstr, fragmentNodeID);
                bool imageTypeMatching = String.Equals(imageTypeStr, fragmentImageType);
                bool imageNumberMatching = String.Equals(imageNumberStr, fragmentImageNumber);
                bool fragmentNumberMatching = String.Equals(fragmentNumberStr, fragmentFragmentNumber);

                // Fragments of other images from the same node are skipped. Image type is not
                // compared, so a fragment counts by its number whatever its type.
                if (!nodeIDMatching || !imageNumberMatching)
                {
                    continue;
                }

                int fragmentIndex;
                if (!int.TryParse(fragmentFragmentNumber, out fragmentIndex) || fragmentIndex < 0 || fragmentIndex >= totalExpectedFragments)
                {
                    logger.Info("CheckAllFragmentsReceived - Fragment number out of range, ignoring file: " + fragment);
                    continue;
                }

                // allFragmentsReceived marks which indices exist, so its sum counts distinct
                // fragments, while duplicateFragments counts copies. Two files for fragment 3 give
                // 2 in duplicateFragments and 1 in allFragmentsReceived.
                allFragmentsReceived[fragmentIndex] = 1;
                duplicateFragments[fragmentIndex]++;

                logger.Trace("CheckAllFragmentsReceived - File in directory matching nodeID: " + fragment);
                logger.Trace("CheckAllFragmentsReceived - Fragments Array: [{0}]", string.Join(", ", allFragmentsReceived));
                logger.Trace("CheckAllFragmentsReceived - Duplicate Fragments Array: [{0}]", string.Join(", ", duplicateFragments));
            }
            // This is a check to see if there are more than 1 copy of a fragment. If yes, move the duplicates into the archive.
            for (int i = 0; i < totalExpectedFragments; i++)
            {
                if (duplicateFragments[i] > 1)
                {
                    logger.Trace("CheckAllFragmentsReceived - Duplicates of fragment number :" + i.ToString());
                    // Rebuilds the names of the copies: image type 00 for fragment 0 and 01
                    // otherwise, with the fragment number padded to two digits, e.g.
                    // 1000_01_05_03*.*. The directory listing order decides which copy stays.
                    string duplicateSearchString = nodeIDstr +"_"+ (i == 0 ? "00" : "01") + "_" + imageNumberStr + "_" + i.ToString("D2")  +"*.*";
                    string[] duplicatedImageFiles = Directory.GetFiles(incomingPath, duplicateSearchString);

                    logger.Trace("length: " + duplicatedImageFiles.Length);

                    // Start at 1 to skip the first fragment - do not move it.
                    for (int j = 1; j < duplicatedImageFiles.Length; j++)
                    {
                        logger.Trace("CheckAllFragmentsReceived - j: " + j.ToString());
                        logger.Trace("CheckAllFragmentsReceived - full: " + duplicatedImageFiles[j]);
                        logger.Trace("CheckAllFragmentsReceived - filename: " + Path.GetFileName(duplicatedImageFiles[j]));
                        string tempAssembledImageFile = Path.GetFileName(duplicatedImageFiles[j]);
                        try
                        {
                            File.Move(duplicatedImageFiles[j], archiveDirectory + tempAssembledImageFile);
                            logger.Trace("CheckAllFragmentsReceived - Moved duplicate fragment file {0} to {1}", duplicatedImageFiles[j] ,archiveDirectory + tempAssembledImageFile);
                        }
                        catch (Exception e)
                        {
                            logger.Error(e.ToString());
                        }
                    }
                }

            }

            logger.Info("CheckAllFragmentsReceived - NodeID: " + nodeIDstr + " : Fragments Array Sum = " + allFragmentsReceived.Sum() +" , Total Fragments Expected = " + totalExpectedFragments);

            // Ready to assemble if the nodeID is configured and all fragments were received
            if (GlobalVariables.deviceList.Contains(nodeID))
            {
                // A node missing from deviceList never becomes ready, even with every fragment
                // present, so its files stay in the incoming directory until they time out.
                readyToAssemble = allFragmentsReceived.Sum() == totalExpectedFragments;
            }
            else
            {
                logger.Info("CheckAllFragmentsReceived - NodeID: " + nodeIDstr + " does not exist in the configuration file.");
                readyToAssemble = false;

            }

            return (readyToAssemble, totalExpectedFragments);
        }

        /// <summary>
        /// Joins the fragment payloads in fragment-number order into one PGM in outputPath. Returns
        /// the node ID, the image number text, 0, width, height, PGM file name and timestamp. If
        /// the incoming directory does not hold exactly totalExpectedFragments files of this image,
        /// nothing is written, and node ID 0 and an empty file name come back.
        /// </summary>
        private (int, string, int, int, int, string, long) ReconstructImage(string fragmentPath, string incomingPath, string outputPath, string archivePath, int totalExpectedFragments, int imageNum)
        {
            logger.Trace("ReconstructImage - Incoming Fragment: " + fragmentPath);

            int nodeID, imageType, imageNumber, fragmentNumber, rasterLength;
            string nodeIDstr, imageTypeStr, imageNumberStr;
            int imageTotalBytes, batteryInt, rssiInt;
            int resizeCols = 0, resizeRows = 0;
            string  assembledFilenamePGM= "";
            long timestamp;

            nodeIDstr = Path.GetFileName(fragmentPath).Split('_')[0];
            imageTypeStr = Path.GetFileName(fragmentPath).Split('_')[1];
            imageNumberStr = Path.GetFileName(fragmentPath).Split('_')[2];

            // Parse nodeID, imageType, image_, fragment_, rasterLength
            nodeID = int.Parse(Path.GetFileName(fragmentPath).Split('_')[0]);
            imageType = int.Parse(Path.GetFileName(fragmentPath).Split('_')[1]);
            imageNumber = int.Parse(Path.GetFileName(fragmentPath).Split('_')[2]);
            fragmentNumber = int.Parse(Path.GetFileName(fragmentPath).Split('_')[3]);
            rasterLength = int.Parse(Path.GetFileName(fragmentPath).Split('_')[4]);
            batteryInt = int.Parse(Path.GetFileName(fragmentPath).Split('_')[5]);
            rssiInt = int.Parse(Path.GetFileName(fragmentPath).Split('_')[6]);
            imageTotalBytes = int.Parse(Path.GetFileName(fragmentPath).Split('_')[7]);
            timestamp = long.Parse(Path.GetFileName(fragmentPath).Split('_')[8]);

            // Image dimensions from raster length and total bytes
            resizeCols = rasterLength;
            // rasterLength is the width in pixels and the height is the total divided by it, e.g.
            // 4800 bytes at 80 per row give 60 rows. A remainder is dropped, and bytes past width
            // x height stay in the file unread.
            resizeRows = imageTotalBytes / rasterLength;

            string message = "ReconstructImage - Parsed variables from filename - nodeID: " + nodeID.ToString() + "; imageType: " + imageType.ToString() + "; imageNumber: " + imageNumber.ToString() + "; fragmentNumber: " + fragmentNumber.ToString() + "; rasterLength: " + rasterLength.ToString() + "; batteryLevel: " + batteryInt.ToString() + "; rssi: " + rssiInt.ToString() + "; imageTotalBytes: " + imageTotalBytes.ToString() + "; timestamp: " + timestamp.ToString();
            logger.Trace(message);        

            int resultNodeID = 0;
            int resultImageNum = 0;

            // ?? matches any two-character image type, so fragments of both types are counted.
            string searchString = nodeIDstr + "_??_" + imageNumberStr + "_*.*";
            logger.Trace("ReconstructImage - Searching for these files: " + searchString);
            if(Directory.GetFiles(incomingPath, searchString).Count() == totalExpectedFragments)
            {
                resultNodeID = nodeID;

                // The first fragment has image type 00, all further fragments 01
                string[] searchFragmentArray = new string[totalExpectedFragments];
                // Fragment numbers are matched in two-digit form (00, 01, ...), so fragment names
                // must use that padding to be found.
                searchFragmentArray[0] = nodeID.ToString() + "_00_" + imageNumberStr + "_00*.*";

                for (int i=1; i < totalExpectedFragments; i++)
                {
                    searchFragmentArray[i] = nodeID.ToString() + "_01_" + imageNumberStr + "_" + i.ToString("D2") + "*.*";
                    logger.Trace("ReconstructImage - searchString[" + i.ToString() + "]: " + searchFragmentArray[i]);
                }


                string[] tempArray = Directory.GetFiles(incomingPath, searchFragmentArray[0]);
                // When several files match a pattern, the first one listed is used.
                string assembledImageFilename = tempArray[0];
                byte[] imageData = File.ReadAllBytes(assembledImageFilename);
                logger.Trace("ReconstructImage - filePath: " + assembledImageFilename);
                logger.Debug("ReconstructImage - searchString[0]: " + searchFragmentArray[0] + " - imageData length: " + imageData.Length.ToString());

                for (int i = 1; i < totalExpectedFragments; i++)
                {
                    logger.Trace("ReconstructImage - searchString[" + i.ToString() + "]: " + searchFragmentArray[i]);
                    tempArray = Directory.GetFiles(incomingPath, searchFragmentArray[i]);
                    logger.Trace("ReconstructImage - foundFile[0]: " + tempArray[0] + ", size: "+tempArray.Length.ToString());
                    string filePath = tempArray[0];
                    logger.Trace("ReconstructImage - filePath: " + filePath);
                    byte[] partialData = File.ReadAllBytes(filePath);
                    logger.Trace("ReconstructImage - Read bytes");

                    // Payloads are appended in ascending fragment order, and that order defines
                    // the pixel order of the image.
                    imageData = imageData.Concat(partialData).ToArray();
                    logger.Debug("ReconstructImage - searchString[" + i.ToString() + "]: " + searchFragmentArray[i] + " - partialData length: " + partialData.Length.ToString()+", imageData length: " +imageData.Length.ToString());
                }

                int imageMaxVal = 255;

                // Named after the fragment that completed the set, with .pgm in place of any
                // extension; DirectoryChanged and ArchiveProcessedFiles use this name.
                assembledFilenamePGM = Path.GetFileNameWithoutExtension(fragmentPath) + ".pgm";

                string outputString = outputPath + assembledFilenamePGM;

                File.AppendAllText(outputString, "P5" + "\n"); // P5 = binary grayscale PGM
                File.AppendAllText(outputString, resizeCols.ToString() + " " + resizeRows.ToString() + "\n"); // width height
                File.AppendAllText(outputString, imageMaxVal.ToString() + "\n"); // maxGreyVal

                logger.Trace("ReconstructImage - Combining data from image fragments");

                // Pixel bytes follow the header's final newline directly, which is where
                // PgmLoadFromFile starts reading pixels.
                using (FileStream fs = new FileStream(outputString, FileMode.Append))
                {
                    fs.Write(imageData, 0, imageData.Length);
                }
            }

            logger.Trace("ReconstructImage - Image reconstructed.  Starting image slicing.");

            return (resultNodeID, imageNumberStr, resultImageNum, resizeCols, resizeRows, assembledFilenamePGM, timestamp);
        }

        // Extracts a single digit image from an assembled image. It does NOT reconstruct the image. It assumes that image has been reconstructed and is being handed to it for processing.
        private (string , int) ExtractDigitPGM(byte[,] imageArray, string assembledImageFilename, string extractedDirectory, int numCols, int numRows, int nodeID, int totalDigits, int i, int centerX, int centerY, int extractWidth, int extractHeight)
        {
            logger.Trace("ExtractDigitPGM - Entered ExtractDigitPGM function");
            
            logger.Trace("ExtractDigitPGM - assembledImageFilename: " + assembledImageFilename);
            logger.Trace("ExtractDigitPGM - extractedDirectory: " + extractedDirectory);
            logger.Trace("ExtractDigitPGM - nodeID: " + nodeID.ToString());
            logger.Trace("ExtractDigitPGM - totalDigits: " + totalDigits.ToString());
            logger.Trace("ExtractDigitPGM - i: " + i.ToString());
            logger.Debug("ExtractDigitPGM - center ({0}, {1}) - extract {2} x {3}: ", centerX.ToString(), centerY.ToString(), extractWidth.ToString(), extractHeight.ToString());

            // Only the column count is needed to place the window horizontally; numRows is used
            // for the vertical placement below.
            int totalDimension = numCols;

            // 8 bit grey levels
            int maxGreyVal = 255;

            // Example: assembled file A.pgm and digit 2 give A_2.pgm. This bare name is returned,
            // and the caller joins it to the directory again.
            string outputDigitPGMName = Path.GetFileNameWithoutExtension(assembledImageFilename) + "_" + i.ToString()+".pgm";
            string outputDigitPGM = extractedDirectory + outputDigitPGMName;

            logger.Debug("ExtractDigitPGM - Single Digit Output PGM: " + outputDigitPGM);


            // PrintHeader BEGIN
            File.AppendAllText(outputDigitPGM, "P5" + "\n");
            File.AppendAllText(outputDigitPGM, extractWidth.ToString() + " " + extractHeight.ToString() + "\n");
            File.AppendAllText(outputDigitPGM, maxGreyVal.ToString() + "\n");
            // PrintHeader END

            int startingCol = 0;

            // Keep the extraction window inside the image
            if ((centerX-(extractWidth/2)) < 0)
            {
                // Example with width 40 on a 320-column image: centre 10 would start at -10, so
                // the window starts at 0. Centre 300 would reach past column 319, so it starts at
                // 280. Centre 100 starts at 80.
                startingCol = 0;
                logger.Trace("ExtractDigitPGM - StartingCol Case 1: " + startingCol.ToString());
            }
            else if((centerX + (extractWidth / 2)) > (totalDimension-1))
            {
                startingCol = totalDimension - extractWidth;
                logger.Trace("ExtractDigitPGM - StartingCol Case 2: " + startingCol.ToString()+"="+totalDimension.ToString()+"-"+extractWidth.ToString());
            }
            else
            {
                startingCol = centerX - (extractWidth / 2);
                logger.Trace("ExtractDigitPGM - StartingCol Case 3: " + startingCol.ToString()+"="+centerX.ToString()+"-"+extractWidth.ToString()+"/2");
            }

            // Same placement for rows in one expression: centre 5 with height 30 on 60 rows gives
            // max(0, min(-10, 30)) = 0.
            int startingRow = Math.Max(0, Math.Min(centerY - (extractHeight / 2), numRows - extractHeight));

            using (FileStream fs = new FileStream(outputDigitPGM, FileMode.Append))
            {
                for (int j = startingRow; j < startingRow + extractHeight; j++)
                {
                    for (int k = startingCol; k < startingCol + extractWidth; k++)
                    {
                        fs.WriteByte((byte)imageArray[j, k]);
                    }
                }
            }

            logger.Trace("ExtractDigitPGM - Leaving function");

            return (outputDigitPGMName, 0);
        }



        // Loads a binary PGM file into a 2D byte array.
        private (int , int, int, byte[,]) PgmLoadFromFile(string file)
        {
            logger.Trace("PgmLoadFromFile - Input file: " + file);

            byte[,] pixValues;
            int width, height, maxScale;

            int count = 0;


            using (FileStream fs = new FileStream(file, FileMode.Open))
            {
                BinaryReader reader = new BinaryReader(fs);

                // The first line, the magic number, is read and discarded, so the binary P5 layout
                // is assumed.
                NextNonCommentLine(reader);

                string wh = NextNonCommentLine(reader);
                // Width and height must be on one line separated by a single space, which is how
                // every writer in this class produces them.
                string[] splitted = wh.Split(' ');
                width = int.Parse(splitted[0]);
                height = int.Parse(splitted[1]);

                maxScale = int.Parse(NextNonCommentLine(reader));

                // Rejects dimensions the remaining bytes cannot fill, e.g. 80 x 60 needs 4800
                // bytes after the header. The product is taken in long, so large values cannot
                // overflow.
                if (width <= 0 || height <= 0 || (long)width * height > fs.Length - fs.Position)
                {
                    throw new InvalidDataException("PgmLoadFromFile - Invalid image dimensions in " + file);
                }

                pixValues = new byte[height, width];
                for (int i = 0; i < height; i++)
                {
                    for (int j = 0; j < width; j++)
                    {
                        // Reads one byte per pixel, whatever maxScale says.
                        pixValues[i,j] = reader.ReadByte();
                        count++;
                    }
                }
                
                logger.Trace("PgmLoadFromFile - count: " + count.ToString());

            }
            logger.Trace("PgmLoadFromFile - width: " + width.ToString());

            return (width, height, maxScale, pixValues);

        }

        // Moves the fragments and the processed files of an image to the archive directories.
        private int ArchiveProcessedFiles(int nodeID, string strImageNumber, string fragmentDirectory, string toProcessDirectory, string digitPGMDirectory, string archiveDirectory, string fullFilename, string fullImageDirectory)
        {
            logger.Trace("ArchiveProcessedFiles - nodeID: " + nodeID.ToString());
            logger.Trace("ArchiveProcessedFiles - strImageNumber: " + strImageNumber);
            logger.Trace("ArchiveProcessedFiles - fragmentDirectory: " + fragmentDirectory);
            logger.Trace("ArchiveProcessedFiles - toProcessDirectory: " + toProcessDirectory);
            logger.Trace("ArchiveProcessedFiles - digitPGMDirectory: " + digitPGMDirectory);
            logger.Trace("ArchiveProcessedFiles - archiveDirectory: " + archiveDirectory);

            // Both patterns match names that start with the node ID, an underscore, any two digits
            // and the image number. This covers the fragments and the files named after them.
            string sPatternFragments = "^" + nodeID.ToString() + "_\\d{2}_" + strImageNumber;
            string sPatternToProcess = "^" + nodeID.ToString() + "_\\d{2}_" + strImageNumber;
            logger.Trace("ArchiveProcessedFiles - sPatternFragments: " + sPatternFragments);
            logger.Trace("ArchiveProcessedFiles - sPatternToProcess: " + sPatternToProcess);

            // Fragments of this image leave the incoming directory for archiveDirectory, so later
            // Created events no longer find them. A failed move is logged and the loop continues.
            foreach (string fragment in Directory.GetFiles(fragmentDirectory))
            {
                logger.Trace("ArchiveProcessedFiles - File: " + fragment);
                string fragmentFilename = Path.GetFileName(fragment);
                logger.Trace("ArchiveProcessedFiles - Filename Only: " + fragmentFilename);

                if (Regex.IsMatch(fragmentFilename, sPatternFragments))
                {
                    try
                    {
                        File.Move(Path.Combine(fragmentDirectory, fragmentFilename), Path.Combine(archiveDirectory, fragmentFilename));
                        logger.Trace("ArchiveProcessedFiles - {0} was moved to {1}.", Path.Combine(fragmentDirectory, fragmentFilename), Path.Combine(archiveDirectory, fragmentFilename));
                    }
                    catch (Exception e)
                    {
                        logger.Error(e.ToString());
                    }
                }
            }

            try
            {
                // The assembled image goes to its own directory first. The loop after it then
                // sweeps any other matching files from the same directory into archiveDirectory.
                File.Move(toProcessDirectory + fullFilename, fullImageDirectory + fullFilename);
                logger.Trace("ArchiveProcessedFiles - {0} was moved to {1}.", toProcessDirectory + fullFilename, fullImageDirectory + fullFilename);
            }
            catch (Exception e)
            {
                logger.Error(e.ToString());
            }
            logger.Trace("ArchiveProcessedFiles - {0} was moved to {1}.", toProcessDirectory + fullFilename, fullImageDirectory + fullFilename);

            foreach (string processedFile in Directory.GetFiles(toProcessDirectory))
            {
                string processedFilename = Path.GetFileName(processedFile);

                if (Regex.IsMatch(processedFilename, sPatternToProcess))
                {
                    try
                    {
                        File.Move(Path.Combine(toProcessDirectory, processedFilename), Path.Combine(archiveDirectory, processedFilename));
                        logger.Trace("ArchiveProcessedFiles - {0} was moved to {1}.", toProcessDirectory + processedFilename, archiveDirectory + processedFilename);
                    }
                    catch (Exception e)
                    {
                        logger.Error(e.ToString());
                    }
                }
            }

            return 0;
        }

        // Compares a reading with the last accepted reading of the node.
        // Returns 0 if plausible, 1 if the reading dropped, 2 if it rose too fast.
        private int CheckFinalResult(int nodeID, long currentTimestamp, int currentResult)
        {
            int allowedDecrease = 10;
            int resultCode = 0;

            var lastReadings = m_TALVITRALastReadings.Select(kvp => kvp.Key.ToString() + ": " + kvp.Value.ToString());
            logger.Debug("CheckFinalResult - Initial TALVITRALastReadings Dictionary - " + string.Join(" ; ", lastReadings));

            // The first reading of a node is stored and accepted; later readings are compared with
            // the last accepted value.
            if (!m_TALVITRALastReadings.ContainsKey(nodeID))
            {
                logger.Debug("CheckFinalResult - Enter Dictionary PreviousResults doesn't contain key.  Adding nodeID: " + nodeID.ToString());
                m_TALVITRALastReadings[nodeID] = currentResult;
            }
            else
            {
                logger.Debug("CheckFinalResult - Enter Dictionary PreviousResults contains nodeID: " + nodeID.ToString());
                logger.Debug("CheckFinalResult - Enter Dictionary PreviousResults[nodeID]: " + m_TALVITRALastReadings[nodeID].ToString());
                // A drop of more than allowedDecrease counts as an error: with a last reading of
                // 5000, 4989 gives code 1 and 4990 passes.
                if (currentResult < m_TALVITRALastReadings[nodeID] - allowedDecrease)
                {
                    logger.Debug("CheckFinalResult - currentResult = {0} , previousResult = {1}", currentResult.ToString(), m_TALVITRALastReadings[nodeID].ToString());
                    resultCode = 1;
                }
            }

            logger.Debug("CheckFinalResult - Checking timestamps");
            if (!m_TALVITRALastTimestamps.ContainsKey(nodeID))
            {
                logger.Debug("CheckFinalResult - Enter Dictionary PreviousTimestamps doesn't contain key.  Adding nodeID: " + nodeID.ToString());
                m_TALVITRALastTimestamps[nodeID] = currentTimestamp;
            }
            else
            {
                logger.Debug("CheckFinalResult - Enter Dictionary PreviousTimestamps contains nodeID: " + nodeID.ToString());
                logger.Debug("CheckFinalResult - Enter Dictionary PreviousTimestamps[nodeID]: " + m_TALVITRALastTimestamps[nodeID].ToString());

                // Timestamps are in 100-ns intervals
                long deltaHours = (currentTimestamp - m_TALVITRALastTimestamps[nodeID]) / 36000000000L;
                int allowedExtraIncrease = 2;
                long deltaReadings = currentResult - m_TALVITRALastReadings[nodeID];
                // Example: last 5000, now 5500 one hour later gives 500 / 100 - 2 = 3 > 1, so code
                // 2. Three hours later, 3 > 3 is false and the reading passes. Integer division
                // makes any rise under 100 count as 0.
                if (deltaReadings / 100 - allowedExtraIncrease > deltaHours)
                {
                    logger.Debug("CheckFinalResult - deltaReadings = {0} , deltaHours = {1}", deltaReadings.ToString(), deltaHours.ToString());
                    resultCode = 2;
                }
            }

            // Rejected readings leave both dictionaries unchanged, so the next reading is judged
            // against the last accepted one.
            if (resultCode == 0)
            {
                logger.Debug("CheckFinalResult - Updated dictionaries");
                m_TALVITRALastReadings[nodeID] = currentResult;
                m_TALVITRALastTimestamps[nodeID] = currentTimestamp;
            }

            lastReadings = m_TALVITRALastReadings.Select(kvp => kvp.Key.ToString() + ": " + kvp.Value.ToString());
            logger.Debug("CheckFinalResult - Exiting TALVITRALastReading Dictionary - " + string.Join(" ; ", lastReadings));
            logger.Debug("CheckFinalResult - leaving function");

            return resultCode;
        }

        // Basic File Util
        private static string NextAnyLine(BinaryReader br)
        {
            // Reads byte by byte up to and including a line feed, one character per byte, then
            // trims spaces and a carriage return. The reader is left just after the newline, where
            // the pixel data starts after the last header line. Reading past the end throws
            // EndOfStreamException.
            string result = "";
            byte nextByte = 0;
            while (nextByte != 10)
            {
                nextByte = br.ReadByte();
                var nextChar = (char)nextByte;
                result = result + nextChar;
            }
            return result.Trim();
        }

        // Basic File Util
        private static string NextNonCommentLine(BinaryReader br)
        {
            string nextLine = NextAnyLine(br);
            // Skips lines starting with # and blank lines; a comment after data on the same line
            // is not removed.
            while (nextLine.StartsWith("#") || nextLine == "")
                nextLine = NextAnyLine(br);
            return nextLine;
        }

        public static int GetRegistryValue(string key)
        {
            // Opens the local machine hive in the view matching the operating system's bitness, so
            // a 32-bit process still reads the 64-bit registry on a 64-bit system.
            var localKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Environment.Is64BitOperatingSystem ? Microsoft.Win32.RegistryView.Registry64 : Microsoft.Win32.RegistryView.Registry32);
            localKey = localKey.OpenSubKey("Software\\\\Cypress");
            // The value is turned into text and parsed, so a DWORD or a numeric string both work;
            // a missing key or value throws.
            int value = Int32.Parse(localKey.GetValue(key).ToString());
            localKey.Close();
            return value;
        }

        public void WriteResultToDatabase(TALVITRA_Odemeter_Report report)
        {
            try
            {
                logger.Info(string.Format("Reading {0} from node {1} at {2}.", report.Reading.ToString(), report.NodeID, report.TimeStamp));
                // The stored procedure sets this through the ref argument. Only an explicit false
                // is logged, so null is treated like an existing device.
                bool? deviceExists = false;
                DBAccessDataContext db = new DBAccessDataContext();

                // just add the record to database
                db.sp_InsertTALVITRADataExtended_ENG(report.TimeStamp, report.NodeID, report.Reading, report.Battery, (byte)0, report.ErrorCode, (byte)0, (byte)0, m_SaveDiagnostic, report.Sequence, report.RSSI, report.RXPercent, report.UnitStr, ref deviceExists);
                
                //check if the device exist
                if (deviceExists == false)
                {
                    logger.Info(string.Format("Node ID {0} does not exist in the database.", report.NodeID));
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown: the reading is lost, but the watcher keeps
                // processing later files.
                logger.Error(string.Format("Error on WriteResultToDatabase: {0}",ex.ToString()));
            }
        }

        protected override void OnStop()
        {
            // Writes an entry to the service's event log.
            EventLog.WriteEntry("Directory Monitor Service Stopped");
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Sets the name the service runs under; the constructor calls it before anything else.
        /// </summary>
        private void InitializeComponent()
        {
            this.ServiceName = "DirectoryMonitorService";
        }

    }
}
