/*
 * Declares the enums the device code shares: command outcomes, configured reader direction,
 * supported device models and connection modes, each with explicit numbers.
 */
using CModule;
using CModule.Devices;

namespace CModule.Devices
{
    public enum e_device_cmd_result
    {
        undefined = 0,
        success = 1,
        failed = 2,
        partial = 3,
        other = 4,
        uncompatible = 5,
        incomplete = 6
    }

    public enum device_direction
    {
        manual = 0,
        entrance = 1,
        exit = 2,
        open = 3,
        auto = 4
    }

    public enum ts_devices
    {
        undefined = 0,
        i980 = 1,
        i985 = 2,
        xFace380 = 3,
        xFace103 = 4,
        i910 = 5,
        i955 = 6,
        M6 = 7,
        M3P = 8,
        M6P = 9,
        M3 = 10,
        iRIS170 = 11,
        M4P = 12,
        QVisio = 13,
        QVisioPro = 14,
        M4XP = 15,
        M6XP = 16,
        M8P = 17,
        avcom_face = 18,
        avcom_palm = 19
    }

    /// <summary>
    /// The numbers do not follow declaration order (usb_drive is 5, rs232 is 3), so a new member
    /// needs the next free number, 7.
    /// </summary>
    public enum ts_connection_mode
    {
        undefined = 0,
        lan = 1,
        usb_cable = 2,
        usb_drive = 5,
        rs232 = 3,
        rs485 = 4,
        offline = 6
    }

    

}
