/*
 * Data holders for CMI devices: a face with its image bytes, and an iris template with its image.
 * It also lists the face-to-file modes and the eye selection.
 */
using System.Collections.Concurrent;
using System.Windows.Forms;
using CMITech.Client.Entities;
using Devart.Data.MySql;
using CModule;
using CModule.Classes;
using CModule.Classes.Database;
using CModule.Classes.Moduli;
using CModule.Classes.Presence;
using CModule.Devices;

using CModule.Interfaces;
using iTextSharp.text;
using iTextSharp.text.pdf;
using ToolKit;
using zkemkeeper;
using Microsoft.VisualBasic;
using Devart.Data;
using System.Security.Policy;
using System.IO.Ports;

namespace CModule.Devices
{
    #region Structure of CMI devices

    public struct CMIFace
    {
        public Face Face;
        public byte[] FaceImage;
    }
    public struct CMIIris
    {
        public byte[] IrisTemplate;
        public byte[] IrisImage;
    }
    #endregion

    /// <summary>
    /// Both enums start at 1, so a zero value is not one of their named members.
    /// </summary>
    public enum CMIFaceToFile
    {
        Faroff = 1,
        FarOn = 2,
        NearOff = 3,
        NearOn = 4
    }
    public enum CMIEye
    {
        Left = 1,
        Right = 2
    }

}
