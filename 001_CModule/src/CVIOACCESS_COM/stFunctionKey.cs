/*
 * Mirrors a COM struct of five key-value bytes.
 */
using System;
using System.Runtime.InteropServices;

namespace CVIOACCESS_COM
{
    /// <summary>
    /// Pack = 1 leaves no padding, so the struct is exactly 5 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    [Guid("2B6BD7DF-DC96-4366-91D7-45BF0E560A9C"), TypeIdentifier("27b41289-7311-4fc4-832a-8f97dd2bc021", "CVIOACCESS_COM.stFunctionKey")]
    public struct stFunctionKey
    {
        public Byte KeyValue1;
        public Byte KeyValue2;
        public Byte KeyValue3;
        public Byte KeyValue4;
        public Byte KeyValue5;
    }
}
