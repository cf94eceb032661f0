/*
 * Scans the current working directory for .flv files, prints each name, and builds one HTML link
 * line per file whose target is a watch URL made from the file name without its extension. If no
 * file matched it stops; otherwise it refuses a read-only flvlist.htm and then writes a small
 * no-cache HTML page around the collected links. Every exit path waits for a key press.
 */
using System;
using System.IO;

namespace flvlist
{
    static class Module1
    {
        [STAThread()]
        public static void Main()
        {
            Console.WriteLine("********** FLV List **********");
            Console.WriteLine("[情　報] FLVファイルのリストを取得します。");
            Console.WriteLine("[情　報] 対象:\"" + Directory.GetCurrentDirectory() + "\"");

            // result also serves as the found-any flag: it stays empty only when no .flv file
            // matched, which the check below relies on.
            string result = string.Empty;
            foreach (string path in Directory.GetFiles(Directory.GetCurrentDirectory(), "*.flv"))
            {
                string file;
                Console.WriteLine(Path.GetFileName(path));

                file = Path.GetFileName(path);
                // The ID is everything before the last dot, e.g. "a.b.flv" gives "a.b"; the *.flv
                // pattern ensures a dot exists, so LastIndexOf does not return -1 here.
                result += "<a href=\"http://www.nicovideo.jp/watch/" + file.Substring(0, file.LastIndexOf(@".")) +
                    "\">" + file + "</a><br>" + Environment.NewLine;
            }

            if (result == "")
            {
                Console.WriteLine("[エラー] FLVファイルが見つかりませんでした。");
                Console.WriteLine("(何かキーを押すと終了します...)");
                Console.ReadKey();
                return;
            }

            Console.WriteLine("[情　報] リストを\"flvlist.htm\"へ出力します。");
            if (File.Exists("flvlist.htm"))
            {
                FileAttributes attr = File.GetAttributes("flvlist.htm");

                // Checked before opening the writer, since StreamWriter on a read-only file fails
                // with an exception instead of printing this message.
                if ((attr & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                {
                    Console.WriteLine("[エラー] \"flvlist.htm\"は読み取り専用です。");
                    Console.WriteLine("(何かキーを押すと終了します...)");
                    Console.ReadKey();
                    return;
                }
                else
                {
                    Console.WriteLine("[情　報] \"flvlist.htm\"を上書きします。");
                }
            }
            else
            {
                Console.WriteLine("[情　報] \"flvlist.htm\"を新規に作成します。");
            }

            // Creates the file or truncates an existing one; the using block flushes and closes it
            // before the completion message.
            using (StreamWriter outputFile = new StreamWriter("flvlist.htm"))
            {
                outputFile.WriteLine("<html>");
                outputFile.WriteLine("<head>");
                outputFile.WriteLine("<meta http-equiv=\"Pragma\" content=\"no-cache\">");
                outputFile.WriteLine("<meta http-equiv=\"Cache-Control\" content=\"no-cache\">");
                outputFile.WriteLine("<meta http-equiv=\"Expires\" content=\"Thu, 01 Dec 1994 16:00:00 GMT\">");
                outputFile.WriteLine("<title>FLV File List</title>");
                outputFile.WriteLine("</head>");
                outputFile.WriteLine("<body>");
                // Write rather than WriteLine, because each link line already ends with
                // Environment.NewLine.
                outputFile.Write(result);
                outputFile.WriteLine("</body>");
                outputFile.WriteLine("</html>");
            }

            Console.WriteLine("[情　報] 完了しました。");
            Console.WriteLine("(何かキーを押すと終了します...)");
            Console.ReadKey();
        }
    }
}
