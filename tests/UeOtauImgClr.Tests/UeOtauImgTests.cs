using System;
using DRANEBEX.HostTools.UeOtauImgClr;
using Xunit;

public class UeOtauImgTests
{
    [Fact]
    public void VersionBoundsAndOffsets()
    {
        Assert.Equal(1, UeOtauImg.GetMinDranebexOtauVersion());
        Assert.Equal(7, UeOtauImg.GetMaxDranebexOtauVersion());
        UInt16 bytes = 0, words = 0;
        Assert.True(UeOtauImg.GetDranebexOtauOffsets(5, ref bytes, ref words));
        Assert.Equal(new[] { 0x3D00, 0x1E80 }, new int[] { bytes, words });
        Assert.True(UeOtauImg.GetDranebexOtauOffsets(7, ref bytes, ref words));
        Assert.Equal(new[] { 0x4800, 0x2400 }, new int[] { bytes, words });
        Assert.False(UeOtauImg.GetDranebexOtauOffsets(8, ref bytes, ref words));
    }

    [Fact]
    public void InitialiseRefusesBadVersionOrOffsetsWithReason()
    {
        using (var img = new UeOtauImg())
        {
            Assert.False(img.Initialise(8, 0x100, 0x2400));
            Assert.Equal("DRANEBEX OTAU version 8 is not supported (supported: 1 to 7)", img.GetLastError());
            Assert.False(img.Initialise(7, 0x100, 0x1E80));
            Assert.Contains("Application offset 0x1E80", img.GetLastError());
            Assert.False(img.Initialise(7, 0, 0x2400));
            Assert.Contains("Shared data offset 0x0", img.GetLastError());
            Assert.True(img.Initialise(7, 0x100, 0x2400));
        }
    }

    [Fact]
    public void AddSharedDataSectionNeedsInitialise()
    {
        using (var img = new UeOtauImg())
        {
            Assert.False(img.AddSharedDataSection());
            Assert.Contains("call Initialise before AddSharedDataSection", img.GetLastError());
            Assert.True(img.Initialise(1, 0x80, 0x1E80));
            Assert.True(img.AddSharedDataSection());
        }
    }
}
