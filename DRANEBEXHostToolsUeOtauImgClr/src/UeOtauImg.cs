using System;
using System.Runtime.InteropServices;

namespace DRANEBEX.HostTools.UeOtauImgClr 
{
    /// <summary>
    /// This class encapsulates methods related to initialising and using UE OtauImg Library.
    /// </summary>
    public partial class UeOtauImg
    {
        /// <summary>
        /// Shared data items used as a programmer interface to the library.
        /// </summary>
        public enum SharedDataItem
        {
            /// <summary>
            /// Shared\Current executable application id item
            /// </summary>
            SDATA_ITEM_CUR_APP       = 0x00,
            /// <summary>
            /// Shared\Device name item
            /// </summary>
            SDATA_ITEM_DEVICE_NAME   = 0x01,
            /// <summary>
            /// Shared\Device auth key item
            /// </summary>
            SDATA_ITEM_AUTH_KEY      = 0x02
        };

        /// <summary>
        /// Unmanaged UE OtauImg Library
        /// </summary>
        unsafe private CUeOtauImg* mpUeOtauImg;

        /// <summary>
        /// Default values to initialise the UE OTAU upgrade image library.<br></br>
        /// <b>returns True if succesful, else False with error message.</b><br></br>
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean Initialise(UInt16 aDranebexOtauVersion, UInt16 aDataOffsetWords, UInt16 aAppOffsetWords)
        {
            // The unmanaged pointer field can only be read inside an unsafe block.
            unsafe
            {
                // Offsets are passed as given, in words rather than bytes; a false result means
                // the reason can be read through GetLastError.
                return UeOtauImg.Initialise(mpUeOtauImg, aDranebexOtauVersion, aDataOffsetWords, aAppOffsetWords);
            }
        }

        /// <summary>
        /// Add to the upgrade image shared data section. Parameters defining the data are set by calling <br>AddSharedDataItem()</br>.<br></br>
        /// <br>After calling <b>AddSharedDataSection()</b>, <b>AddApplicationSection()</b> must then be used to complete the upgrade image</br>.<br></br>
        /// <br>Also see </br>CUeOtauImg's methods.<br></br>
        /// <b>returns True if successful, else False with error message</b>.<br></br>
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean AddSharedDataSection()
        {
            unsafe
            {
                // Only meaningful after Initialise has set the image layout; success means
                // AddApplicationSection must still be called to finish the image.
                return UeOtauImg.AddSharedDataSection(mpUeOtauImg);
            }
        }

        /// <summary>
        /// Gets last error message.<br></br>
        /// <b>returns last error message.</b><br></br>
        /// </summary>
        public String GetLastError()
        {
            unsafe
            {
                // GetUeOtauImg is applied to mpUeOtauImg before the error text is read, and a new
                // managed String is built from the returned characters each call, so the caller
                // owns its own copy.
                return new String(UeOtauImg.GetLastError(UeOtauImg.GetUeOtauImg(mpUeOtauImg)));
            }
        }

        /// <summary>
        /// Get the maximum supported DRANEBEX OTAU version.<br></br>
        /// <b>returns Maximum DRANEBEX OTAU version.</b><br></br>
        /// </summary>
        public static UInt16 GetMaxDranebexOtauVersion()
        {
            // Static, so it needs no library instance; callers can check a version against this
            // before calling Initialise.
            return CUeOtauImg.GetMaxDranebexOtauVersion();
        }

        /// <summary>
        /// Get the minimum supported DRANEBEX OTAU version.<br></br>
        /// <b>returns Minimum DRANEBEX OTAU version.</b><br></br>
        /// </summary>
        public static UInt16 GetMinDranebexOtauVersion()
        {
            // Together with the maximum, bounds the version accepted by Initialise.
            return CUeOtauImg.GetMinDranebexOtauVersion();
        }

        /// <summary>default application id 1</summary>
        public static UInt16 CURRENT_APP_ID_DEFAULT = 0x1;
    }
}
