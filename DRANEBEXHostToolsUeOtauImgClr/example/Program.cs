/*
 * Prints the supported DRANEBEX OTAU version range and each version's application offsets, then
 * takes one image through initialisation.
 */
using System;
using DRANEBEX.HostTools.UeOtauImgClr;

// Builds the start of an OTAU upgrade image, then shows why a bad version is refused.
class Program
{
    static void Main()
    {
        UInt16 min = UeOtauImg.GetMinDranebexOtauVersion(), max = UeOtauImg.GetMaxDranebexOtauVersion();
        Console.WriteLine("DRANEBEX OTAU versions {0} to {1}", min, max);
        UInt16 appOffsetBytes = 0, appOffsetDranebex = 0;
        for (UInt16 ver = min; ver <= max; ver++)
        {
            // The success flag is ignored; after the loop both offsets hold the highest version's
            // values, which Initialise reuses.
            UeOtauImg.GetDranebexOtauOffsets(ver, ref appOffsetBytes, ref appOffsetDranebex);
            Console.WriteLine("  version {0}: app offset 0x{1:X} bytes, 0x{2:X} words", ver, appOffsetBytes, appOffsetDranebex);
        }
        using (UeOtauImg img = new UeOtauImg())
        {
            Console.WriteLine("Initialise({0}, 0x100, 0x{1:X}): {2}", max, appOffsetDranebex, img.Initialise(max, 0x100, appOffsetDranebex));
            Console.WriteLine("AddSharedDataSection: {0}", img.AddSharedDataSection());
            // C# evaluates arguments left to right, so GetLastError reads the text left by this
            // failing Initialise.
            Console.WriteLine("Initialise({0}, 0x100, 0x{1:X}): {2} ({3})", max + 1, appOffsetDranebex, img.Initialise((UInt16)(max + 1), 0x100, appOffsetDranebex), img.GetLastError());
        }
    }
}
