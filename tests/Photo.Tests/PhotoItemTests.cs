/*
 * Builds a PhotoItem over a throwaway file and checks what it reports before and after deletion.
 */
using System.IO;
using Photo;
using Xunit;

public class PhotoItemTests
{
    [Fact]
    public void PhotoItemReadsTheFactsOfAFile()
    {
        string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        string file = Path.Combine(dir, "a.thumb.jpg");
        File.WriteAllBytes(file, new byte[3000]);

        var item = new PhotoItem(file);

        // 3000 bytes are expected as 2 KB, not 3.
        Assert.Equal("2 KB", item.Size);
        Assert.Equal("a.thumb.jpg", item.Name);
        Assert.Equal(dir, item.Path);
        Assert.Equal(file, item.FullPath);
        // The tooltip path drops ".thumb" from the name.
        Assert.Equal(Path.Combine(dir, "a.jpg"), item.ToolTipPath);
        Assert.Equal(File.GetLastWriteTime(file), item.DateTime);

        // Afterwards both paths are expected empty, not remembered.
        Directory.Delete(dir, true);
        Assert.Equal("", item.FullPath);
        Assert.Equal("", item.ToolTipPath);
    }
}
