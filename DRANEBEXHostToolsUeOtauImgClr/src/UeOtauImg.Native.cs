using System;
using System.Runtime.InteropServices;

namespace DRANEBEX.HostTools.UeOtauImgClr
{
    /// <summary>
    /// Unmanaged UE OtauImg Library object, only ever handled through a pointer.
    /// </summary>
    internal unsafe struct CUeOtauImg
    {
        /// <summary>Native UE OtauImg Library file.</summary>
        internal const String LIBRARY = "UeOtauImg.dll";

        [DllImport(LIBRARY, EntryPoint = "UeOtauImg_GetMaxDranebexOtauVersion")]
        public static extern UInt16 GetMaxDranebexOtauVersion();

        [DllImport(LIBRARY, EntryPoint = "UeOtauImg_GetMinDranebexOtauVersion")]
        public static extern UInt16 GetMinDranebexOtauVersion();
    }

    /// <summary>
    /// Native half of UeOtauImg: creates and releases the unmanaged library object and calls into it.
    /// </summary>
    public partial class UeOtauImg : IDisposable
    {
        /// <summary>
        /// Creates the unmanaged UE OtauImg Library object; call Initialise before using it.
        /// </summary>
        public UeOtauImg()
        {
            unsafe
            {
                mpUeOtauImg = Create();
            }
        }

        /// <summary>
        /// Releases the unmanaged UE OtauImg Library object.
        /// </summary>
        public void Dispose()
        {
            Release();
            GC.SuppressFinalize(this);
        }

        ~UeOtauImg()
        {
            Release();
        }

        private unsafe void Release()
        {
            Delete(mpUeOtauImg);
            mpUeOtauImg = null;
        }

        /// <summary>
        /// Get the application offsets of a DRANEBEX OTAU version, in bytes and in DRANEBEX (16-bit) words.<br></br>
        /// <b>returns True if the version is supported, else False and the offsets are left unchanged.</b><br></br>
        /// </summary>
        [DllImport(CUeOtauImg.LIBRARY, EntryPoint = "UeOtauImg_GetDranebexOtauOffsets")]
        [return: MarshalAs(UnmanagedType.U1)]
        public static extern Boolean GetDranebexOtauOffsets(UInt16 aDranebexOtauVersion, ref UInt16 aAppOffsetBytes, ref UInt16 aAppOffsetDranebex);

        [DllImport(CUeOtauImg.LIBRARY, EntryPoint = "UeOtauImg_Create")]
        private static extern unsafe CUeOtauImg* Create();

        [DllImport(CUeOtauImg.LIBRARY, EntryPoint = "UeOtauImg_Delete")]
        private static extern unsafe void Delete(CUeOtauImg* apUeOtauImg);

        [DllImport(CUeOtauImg.LIBRARY, EntryPoint = "UeOtauImg_Initialise")]
        [return: MarshalAs(UnmanagedType.U1)]
        private static extern unsafe Boolean Initialise(CUeOtauImg* apUeOtauImg, UInt16 aDranebexOtauVersion, UInt16 aDataOffsetWords, UInt16 aAppOffsetWords);

        [DllImport(CUeOtauImg.LIBRARY, EntryPoint = "UeOtauImg_AddSharedDataSection")]
        [return: MarshalAs(UnmanagedType.U1)]
        private static extern unsafe Boolean AddSharedDataSection(CUeOtauImg* apUeOtauImg);

        /// <summary>
        /// The library reads the error text through a const object; this hands the pointer over as that handle.
        /// </summary>
        private static unsafe IntPtr GetUeOtauImg(CUeOtauImg* apUeOtauImg)
        {
            return (IntPtr)apUeOtauImg;
        }

        [DllImport(CUeOtauImg.LIBRARY, EntryPoint = "UeOtauImg_GetLastError")]
        private static extern unsafe sbyte* GetLastError(IntPtr aUeOtauImg);
    }
}
