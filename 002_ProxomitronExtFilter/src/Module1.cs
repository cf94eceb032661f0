/*
 * Merges two optional filter text files into the Proxomitron-style config default.cfg in the
 * working directory and writes the result back over it. Main runs the merge when a "setup"
 * argument is passed or when the user answers y/Y to a console prompt. It first loads default.cfg,
 * then inserts ext_webpage.txt before the "[Proxies]" section and ext_header.txt before the
 * "[Patterns]" section. It saves only if at least one insertion succeeded. Any read, insert or
 * save failure prints a message, waits for a key and ends the process through ProjectData.EndApp.
 */
namespace ProxomitronExtFilter
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.IO;

    [StandardModule()]
    sealed class Module1
    {
        static bool SetupMode = false;
        static bool WebPageFilterMode = false;
        static bool HeaderFilterMode = false;
        static bool WebPageFilterResult = false;
        static bool HeaderFilterResult = false;
        /// <summary>
        /// True only when no "setup" argument was given, so the success path pauses for a key press
        /// only in the interactive run.
        /// </summary>
        static bool NormalMode = false;
        
        [STAThread()]
        public static void Main()
        {
            string[] args = System.Environment.GetCommandLineArgs();
            string strArg;
            int argID;
            
            // The check starts at index 0, which GetCommandLineArgs fills with the program path.
            // The comparison is case-sensitive, so only the exact lowercase "setup" matches.
            for (argID = 0; argID < args.Length; argID++) {
                strArg = args[argID];
                if (Operators.CompareString(strArg, "setup", false) == 0) {
                    SetupMode = true;
                }
            }
            string YN;
            bool ReadFail;

            if (!SetupMode) {
                NormalMode = true;
                Console.Write("外部フィルタファイルを統合してもよろしいですか？(y/n) : ");
                YN = Console.ReadLine();
                // Any answer other than y or Y leaves SetupMode false, so Main returns without
                // touching any file.
                if ((Operators.CompareString(YN, "y", false) == 0) || (Operators.CompareString(YN, "Y", false) == 0)) {
                    SetupMode = true;
                }
            }
            if (SetupMode) {
                string tmpFilter = "";
                string tmpFilterAdd = "";
                // The SJIS initial value is never used for loading, because each load resets
                // Encoding to AutoDetect first.
                EncodingOperation.EncodingJP Encoding = EncodingOperation.EncodingJP.SJIS;
                string filepath;
                filepath = "default.cfg";
                if (File.Exists(filepath)) {
                    Encoding = EncodingOperation.EncodingJP.AutoDetect;
                    tmpFilter = EncodingOperation.TextFileEncoding.LoadFromFile(filepath, ref Encoding, true, out ReadFail);
                    if (ReadFail) {
                        Console.WriteLine("「" + filepath + "」の読み込みに失敗しました。");
                        Console.WriteLine("何かキーを押すと終了します...");
                        Console.ReadKey(false);
                        ProjectData.EndApp();
                    }
                }
                else {
                    Console.WriteLine("「" + filepath + "」が見つかりませんでした。");
                    Console.WriteLine("何かキーを押すと終了します...");
                    Console.ReadKey(false);
                    ProjectData.EndApp();
                }
                // Keeps whatever value LoadFromFile left in Encoding for default.cfg, so the save
                // below writes with it even though Encoding is reused for the later files.
                EncodingOperation.EncodingJP CfgEncoding = Encoding;
                filepath = "ext_webpage.txt";
                if (File.Exists(filepath)) {
                    Encoding = EncodingOperation.EncodingJP.AutoDetect;
                    tmpFilterAdd = EncodingOperation.TextFileEncoding.LoadFromFile(filepath, ref Encoding, true, out ReadFail);
                    if (ReadFail) {
                        Console.WriteLine("「" + filepath + "」の読み込みに失敗しました。");
                        Console.WriteLine("何かキーを押すと終了します...");
                        Console.ReadKey(false);
                        ProjectData.EndApp();
                    }
                    // Ensures the added text ends in a line break. The extra "\r\n" at the insert
                    // then leaves a blank line before the section marker.
                    if (!tmpFilterAdd.EndsWith("\n") & tmpFilterAdd.Length != 0) {
                        tmpFilterAdd += "\r\n";
                    }
                    if (Operators.CompareString(tmpFilterAdd, "", false) != 0) {
                        try {
                            // Inserts at the line break that precedes "[Proxies]". For example,
                            // "X\r\n\r\n[Proxies]" with "A" becomes "X\r\nA\r\n\r\n\r\n[Proxies]".
                            // If the marker is absent, IndexOf gives -1, Insert throws, and the
                            // catch ends the app.
                            tmpFilter = tmpFilter.Insert(tmpFilter.IndexOf("\r\n[Proxies]"), tmpFilterAdd + "\r\n");
                            WebPageFilterResult = true;
                        }
                        catch (Exception) {
                            Console.WriteLine("「" + filepath + "」の挿入に失敗しました。");
                            Console.WriteLine("何かキーを押すと終了します...");
                            Console.ReadKey(false);
                            ProjectData.EndApp();
                        }
                    }
                } 
                filepath = "ext_header.txt";
                if (File.Exists(filepath)) {
                    Encoding = EncodingOperation.EncodingJP.AutoDetect;
                    tmpFilterAdd = EncodingOperation.TextFileEncoding.LoadFromFile(filepath, ref Encoding, true, out ReadFail);
                    if (ReadFail) {
                        Console.WriteLine("「" + filepath + "」の読み込みに失敗しました。");
                        Console.WriteLine("何かキーを押すと終了します...");
                        Console.ReadKey(false);
                        ProjectData.EndApp();
                    }
                    if (!tmpFilterAdd.EndsWith("\n") & tmpFilterAdd.Length != 0) {
                        tmpFilterAdd += "\r\n";
                    }
                    if (Operators.CompareString(tmpFilterAdd, "", false) != 0) {
                        try {
                            // Searches the text that may already contain the webpage insertion, so
                            // the two insertions build on each other in this order.
                            tmpFilter = tmpFilter.Insert(tmpFilter.IndexOf("\r\n[Patterns]"), tmpFilterAdd + "\r\n");
                            HeaderFilterResult = true;
                        }
                        catch (Exception) {
                            Console.WriteLine("「" + filepath + "」の挿入に失敗しました。");
                            Console.WriteLine("何かキーを押すと終了します...");
                            Console.ReadKey(false);
                            ProjectData.EndApp();
                        }
                    }
                } 

                // Writing is skipped when both extra files are missing or empty, so default.cfg
                // stays unchanged.
                if (WebPageFilterResult || HeaderFilterResult) {
                    filepath = "default.cfg";
                    if (EncodingOperation.TextFileEncoding.SaveToFile(filepath, tmpFilter, CfgEncoding)) {
                        Console.WriteLine("外部フィルタファイルを統合しました。");
                        // When started with "setup", nothing waits for a key and Main simply
                        // returns.
                        if (NormalMode) {
                            Console.WriteLine("何かキーを押すと終了します...");
                            Console.ReadKey(false);
                            ProjectData.EndApp();
                        }
                    }
                    else {
                        Console.WriteLine("「" + filepath + "」の保存に失敗しました。");
                        Console.WriteLine("何かキーを押すと終了します...");
                        Console.ReadKey(false);
                        ProjectData.EndApp();
                    }
                }
                else {
                    Console.WriteLine("統合する内容がありませんでした。");
                    Console.WriteLine("何かキーを押すと終了します...");
                    Console.ReadKey(false);
                    ProjectData.EndApp();
                }
            }
        }
    }
}
