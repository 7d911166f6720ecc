// Stand-in for the entities and enums of the CMITech terminal client library, which cannot be
// had. Only the members the project's code reads and writes (CMI_Device, devices_shared,
// CTS_Device, VB CMIBase/mdlComune), written from those uses.
using System;

namespace CMITech.Client
{
    /// <summary>The face image kinds, as the SubId of a Face.</summary>
    public class ClientBase
    {
        public const int FarOff = 1;
        public const int FarOn = 2;
        public const int NearOff = 3;
        public const int NearOn = 4;
    }
}

namespace CMITech.Client.Enums
{
    /// <summary>What a file sent with UMXClient.SaveFileToDevice is.</summary>
    public enum UploadFile
    {
        None = 0,
        Iris_Left,
        Iris_Right,
        ClientFarOff,
        ClientFarOn,
        ClientNearOff,
        ClientNearOn
    }
}

namespace CMITech.Client.Entities
{
    /// <summary>A user's access settings, keyed by UUID. Admin 1 marks an administrator.</summary>
    public class UserInfo
    {
        public string UUID = "";
        public string Card = "";
        public int ByPassCard;
        public string Pin = "";
        public int GroupIndex;
        public int Admin;
        public int Indivisual;
        public int ThreeOutAccessAllowed;
        public int ThreeOutStatus;
        public int TimeScheduleCode;

        public UserInfo Clone()
        {
            return (UserInfo)MemberwiseClone();
        }
    }

    public class UserSimple
    {
        public string UserUUID;
        public string UserName;
    }

    public class EnrolTemplate
    {
        public byte[] LeftEyeTemplate;
        public byte[] RightEyeTemplate;

        public EnrolTemplate(byte[] leftEyeTemplate, byte[] rightEyeTemplate)
        {
            LeftEyeTemplate = leftEyeTemplate;
            RightEyeTemplate = rightEyeTemplate;
        }
    }

    /// <summary>The enrolled person behind a user (SubjectUID = the user's UUID), with the iris templates.</summary>
    public class Subject
    {
        public string SubjectUID = "";
        public string LastName = "";
        public EnrolTemplate EnrolTemplate;
        public bool AccessAllowed;
        public int WiegandSite;
        public int WiegandFacility;
        public int WiegandCode;
        public string MatchUntil = "";

        public Subject Clone()
        {
            Subject copy = (Subject)MemberwiseClone();
            if (EnrolTemplate != null)
                copy.EnrolTemplate = new EnrolTemplate(EnrolTemplate.LeftEyeTemplate, EnrolTemplate.RightEyeTemplate);
            return copy;
        }
    }

    public class EnrolFaceFeature
    {
        public byte[] Feature;

        public EnrolFaceFeature(byte[] feature)
        {
            Feature = feature;
        }
    }

    /// <summary>One enrolled face of a user; SubId is one of the ClientBase kinds.</summary>
    public class Face
    {
        public string UserID = "";
        public int SubId;
        public int FaceEyeWidth;
        public int FaceFeatureSize;
        public double FaceFrontalScore;
        public int FaceLEDState;
        public int FaceLeftEyeX;
        public int FaceRightEyeX;
        public double FaceRoll;
        public double FaceScore;
        public EnrolFaceFeature EnrolFaceFeature;

        public Face Clone()
        {
            return (Face)MemberwiseClone();
        }
    }

    /// <summary>
    /// A terminal event. A recognition has EventType "Recognition", AdditionalData "Success" or
    /// "Allowed" when accepted, and Info "direction/.../result" (direction "In", "Out", ...).
    /// </summary>
    public class Log
    {
        public string SubjectUID = "";
        public DateTime Timestamp;
        public string EventType = "";
        public string Info = "";
        public string AdditionalData = "";

        public Log Clone()
        {
            return (Log)MemberwiseClone();
        }
    }
}
