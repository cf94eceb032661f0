/*
 * Runs the listing program in fresh temp folders and inspects the flvlist.htm it writes. The page
 * should hold one watch link per .flv file, using the file name without its extension as the id.
 * When there are no .flv files, or the page is read-only, the program prints an error message
 * instead of writing a page.
 */
using System.IO;
using System.Text.RegularExpressions;
using Xunit;

public class FlvlistTests
{
    [Fact]
    public void WritesOneLinkPerFlvFile()
    {
        string folder = Program.NewFolder();
        File.WriteAllText(Path.Combine(folder, "sm9.flv"), "");
        File.WriteAllText(Path.Combine(folder, "nm123.flv"), "");
        File.WriteAllText(Path.Combine(folder, "memo.txt"), "");

        Program.Run("flvlist.exe", folder, "");

        string page = File.ReadAllText(Path.Combine(folder, "flvlist.htm"));
        Assert.Contains("<a href=\"http://www.nicovideo.jp/watch/sm9\">sm9.flv</a>", page);
        Assert.Contains("<a href=\"http://www.nicovideo.jp/watch/nm123\">nm123.flv</a>", page);
        // Exactly two links means memo.txt is not listed.
        Assert.Equal(2, Regex.Matches(page, "<a href=").Count);
        Assert.DoesNotContain("memo", page);
    }

    [Fact]
    public void ReportsMissingFilesAndReadOnlyPageAndOverwritesWritablePage()
    {
        string empty = Program.NewFolder();
        Assert.Contains("[エラー] FLVファイルが見つかりませんでした。", Program.Run("flvlist.exe", empty, ""));
        Assert.False(File.Exists(Path.Combine(empty, "flvlist.htm")));

        string folder = Program.NewFolder();
        File.WriteAllText(Path.Combine(folder, "sm1.flv"), "");
        string page = Path.Combine(folder, "flvlist.htm");
        File.WriteAllText(page, "old page");
        // A read-only page is reported and left with its old contents.
        File.SetAttributes(page, FileAttributes.ReadOnly);
        Assert.Contains("[エラー] \"flvlist.htm\"は読み取り専用です。", Program.Run("flvlist.exe", folder, ""));
        Assert.Equal("old page", File.ReadAllText(page));

        // Once the page is writable again, the next run replaces the old page completely.
        File.SetAttributes(page, FileAttributes.Normal);
        Program.Run("flvlist.exe", folder, "");
        string written = File.ReadAllText(page);
        Assert.Contains("<a href=\"http://www.nicovideo.jp/watch/sm1\">sm1.flv</a>", written);
        Assert.DoesNotContain("old page", written);
    }
}
