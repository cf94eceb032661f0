/*
 * Runs the merge program through Program.Run in fresh temp folders, then checks its console
 * messages and the exact Shift_JIS bytes of default.cfg. It then calls TextFileEncoding directly.
 * FilterFolder builds each folder: a null filter text leaves that file out, and the optional
 * config text lets a test supply a broken configuration.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using EncodingOperation;
using Xunit;

public class ExtFilterTests
{
    const string Exe = "ProxomitronExtFilter.exe";
    const string Prompt = "外部フィルタファイルを統合してもよろしいですか？(y/n) : ";
    const string Cfg = "# 設定ファイル\r\n[Patterns]\r\n既存のパターン\r\n[Proxies]\r\n";
    /// <summary>
    /// The expected configuration after a merge. The header filter text lands ahead of the
    /// [Patterns] line and the web page filter text ahead of the [Proxies] line, each followed by
    /// blank lines.
    /// </summary>
    const string Merged = "# 設定ファイルヘッダ用フィルタ\r\n\r\n\r\n[Patterns]\r\n既存のパターンページ用フィルタ\r\n\r\n\r\n[Proxies]\r\n";
    static readonly Encoding Sjis = Encoding.GetEncoding(932);

    /// <summary>A folder with default.cfg in Shift_JIS, ext_webpage.txt in UTF-8 and ext_header.txt in EUC-JP.</summary>
    static string FilterFolder(string cfg = Cfg, string webPage = "ページ用フィルタ\r\n", string header = "ヘッダ用フィルタ")
    {
        string folder = Program.NewFolder();
        File.WriteAllBytes(Path.Combine(folder, "default.cfg"), Sjis.GetBytes(cfg));
        if (webPage != null) File.WriteAllBytes(Path.Combine(folder, "ext_webpage.txt"), Encoding.UTF8.GetBytes(webPage));
        if (header != null) File.WriteAllBytes(Path.Combine(folder, "ext_header.txt"), Encoding.GetEncoding("euc-jp").GetBytes(header));
        return folder;
    }

    static byte[] CfgBytes(string folder) => File.ReadAllBytes(Path.Combine(folder, "default.cfg"));

    [Fact]
    public void InteractiveMergeRunsOnYesOnly()
    {
        string folder = FilterFolder();
        string output = Program.Run(Exe, folder, "y\n");
        // The prompt and the result share one line, since the typed answer is not echoed into the
        // captured output.
        Assert.Contains(Prompt + "外部フィルタファイルを統合しました。", output);
        Assert.Equal(Sjis.GetBytes(Merged), CfgBytes(folder));

        folder = FilterFolder();
        // On n the output is the prompt alone, and the file keeps its original bytes.
        Assert.Equal(Prompt, Program.Run(Exe, folder, "n\n"));
        Assert.Equal(Sjis.GetBytes(Cfg), CfgBytes(folder));
    }

    [Fact]
    public void SetupMergesWithoutPrompts()
    {
        string folder = FilterFolder();
        Assert.Equal("外部フィルタファイルを統合しました。\n", Program.Run(Exe, folder, "", "setup"));
        Assert.Equal(Sjis.GetBytes(Merged), CfgBytes(folder));
    }

    [Fact]
    public void ReportsMissingConfigFailedInsertAndNothingToMerge()
    {
        string folder = Program.NewFolder();
        Assert.Contains("「default.cfg」が見つかりませんでした。", Program.Run(Exe, folder, "", "setup"));

        // Without a [Proxies] section the web page filter has nowhere to go, so the run reports
        // the failed insert and leaves the file as it was.
        string noProxies = "[Patterns]\r\n";
        folder = FilterFolder(noProxies);
        Assert.Contains("「ext_webpage.txt」の挿入に失敗しました。", Program.Run(Exe, folder, "", "setup"));
        Assert.Equal(Sjis.GetBytes(noProxies), CfgBytes(folder));

        // Missing filter files and empty ones are both treated as nothing to merge, and the
        // configuration stays unchanged.
        foreach (string folderWithNothing in new[] { FilterFolder(webPage: null, header: null), FilterFolder(webPage: "", header: "") })
        {
            Assert.Contains("統合する内容がありませんでした。", Program.Run(Exe, folderWithNothing, "", "setup"));
            Assert.Equal(Sjis.GetBytes(Cfg), CfgBytes(folderWithNothing));
        }
    }

    [Fact]
    public void DetectsDecodesAndSavesEachEncodingByteForByte()
    {
        const string text = "日本語のテキスト、カタカナとＡＢＣ abc\r\n二行目";
        // Only the UTF8, UTF16LE and UTF16BE files start with a byte order mark. Detect must tell
        // the rest apart by escape sequences, strict UTF-8 decoding and the EUC byte check, with
        // SJIS as the fallback.
        var files = new Dictionary<EncodingJP, byte[]>
        {
            [EncodingJP.SJIS] = Sjis.GetBytes(text),
            [EncodingJP.EUC] = Encoding.GetEncoding("euc-jp").GetBytes(text),
            [EncodingJP.JIS] = Encoding.GetEncoding("iso-2022-jp").GetBytes(text),
            [EncodingJP.UTF8] = new byte[] { 0xEF, 0xBB, 0xBF }.Concat(Encoding.UTF8.GetBytes(text)).ToArray(),
            [EncodingJP.UTF8N] = Encoding.UTF8.GetBytes(text),
            [EncodingJP.UTF16LE] = new byte[] { 0xFF, 0xFE }.Concat(Encoding.Unicode.GetBytes(text)).ToArray(),
            [EncodingJP.UTF16BE] = new byte[] { 0xFE, 0xFF }.Concat(Encoding.BigEndianUnicode.GetBytes(text)).ToArray(),
        };
        string folder = Program.NewFolder();
        foreach (var file in files)
        {
            string path = Path.Combine(folder, file.Key + ".txt");
            File.WriteAllBytes(path, file.Value);
            EncodingJP encoding = EncodingJP.AutoDetect;
            Assert.Equal(text, TextFileEncoding.LoadFromFile(path, ref encoding, true, out bool readFail));
            Assert.Equal(file.Key, encoding);
            Assert.False(readFail);
            Assert.True(TextFileEncoding.SaveToFile(path + ".saved", text, encoding));
            // Byte equality also checks that SaveToFile writes a byte order mark for exactly the
            // encodings that carry one.
            Assert.Equal(file.Value, File.ReadAllBytes(path + ".saved"));
        }

        EncodingJP unread = EncodingJP.AutoDetect;
        // Reading a folder path throws; with catchError true that becomes readFail instead of an
        // exception.
        TextFileEncoding.LoadFromFile(folder, ref unread, true, out bool folderFail);
        Assert.True(folderFail);
        // The parent folder does not exist, so the write fails and SaveToFile returns false.
        Assert.False(TextFileEncoding.SaveToFile(Path.Combine(folder, "missing", "a.txt"), text, EncodingJP.SJIS));
    }
}
