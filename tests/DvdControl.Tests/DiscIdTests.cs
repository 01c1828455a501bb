/*
 * Checks through ManagedDvdController that the disc ID of a temporary VIDEO_TS folder is nonzero,
 * repeats for the same folder and differs for another. It also checks that initialization fails
 * for a folder without VIDEO_TS.IFO.
 */
using System.IO;
using DvdControl;
using Xunit;

public class DiscIdTests
{
	static string Disc(string root, string name, byte ifoByte)
	{
		string videoTs = Path.Combine(root, name, "VIDEO_TS");
		Directory.CreateDirectory(videoTs);
		// Both discs get the same file name and length, so their IDs can differ only through this
		// last IFO byte, which GetDiscID hashes.
		File.WriteAllBytes(Path.Combine(videoTs, "VIDEO_TS.IFO"), new byte[] { 68, 86, 68, ifoByte });
		return Path.Combine(root, name);
	}

	// As the callers do: SetDvdDrive(drive & "VIDEO_TS"), InitializeInterfaces, GetDiscID only after 0, ReleaseInterfaces.
	static int ReadDiscId(string disc, out long id)
	{
		var dvd = new ManagedDvdController();
		dvd.SetDvdDrive(disc + "\\VIDEO_TS");
		int hr = dvd.InitializeInterfaces();
		id = hr == 0 ? dvd.GetDiscID() : 0;
		dvd.ReleaseInterfaces();
		return hr;
	}

	[Fact]
	public void DiscIdIsStableForAFolderDiffersForAnotherAndFailsWithoutVideoTs()
	{
		string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
		string a = Disc(root, "a", 1), b = Disc(root, "b", 2);
		Directory.CreateDirectory(Path.Combine(root, "empty"));
		try
		{
			Assert.Equal(0, ReadDiscId(a, out long first));
			Assert.Equal(0, ReadDiscId(a, out long again));
			Assert.Equal(0, ReadDiscId(b, out long other));
			Assert.NotEqual(0L, first);
			Assert.Equal(first, again);
			Assert.NotEqual(first, other);
			// The empty folder has no VIDEO_TS.IFO, so SetDVDDirectory returns E_INVALIDARG and
			// InitializeInterfaces passes it on.
			Assert.NotEqual(0, ReadDiscId(Path.Combine(root, "empty"), out _));
		}
		finally { Directory.Delete(root, true); }
	}
}
