/*
 * Checks the version range and the version 7 offsets, then that an image refuses version 8 with
 * error text yet still initialises at version 7.
 */
using System;
using DRANEBEX.HostTools.UeOtauImgClr;
using Xunit;

public class UeOtauImgTests
{
    [Fact]
    public void VersionOffsetsInitialiseAndRefusal()
    {
        Assert.Equal(1, UeOtauImg.GetMinDranebexOtauVersion());
        Assert.Equal(7, UeOtauImg.GetMaxDranebexOtauVersion());
        UInt16 bytes = 0, words = 0;
        Assert.True(UeOtauImg.GetDranebexOtauOffsets(7, ref bytes, ref words));
        // The word offset 0x2400 is half the byte offset 0x4800, since each word is 16 bits.
        Assert.Equal(new[] { 0x4800, 0x2400 }, new int[] { bytes, words });
        using (var img = new UeOtauImg())
        {
            Assert.False(img.Initialise(8, 0x100, 0x2400));
            Assert.Contains("version 8 is not supported", img.GetLastError());
            Assert.True(img.Initialise(7, 0x100, words));
            Assert.True(img.AddSharedDataSection());
        }
    }
}
