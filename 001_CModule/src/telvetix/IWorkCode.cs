/*
 * Declares queue action kinds and the work-code contracts. A work code is tied to a TS_Record and
 * carries flags, titles, hooks and a list of ordered functions, and both the code and its
 * functions raise PropertyChanged.
 */
using System.Collections.Generic;
using System.Data;
using System.ComponentModel;

namespace telvetix
{
    /// <summary>
    /// AddUser and EditUser are aliases that equal InsertUser and UpdateUser.
    /// </summary>
    public enum QueueActionType
    {
        Undefind = 0,
        InsertUser = 1,
        UpdateUser = 2,
        DeleteUser = 3,
        AddUser = InsertUser,
        EditUser = UpdateUser
    }


    public interface IWorkCode
    {
        TS_Record Record { get; set; }
        bool AuthorizedUse { get; set; }
        string Desc { get; set; }
        bool ExistsInDB { get; }
        List<IWorkCode_Function> Functions { get; }
        bool HasExecuted { get; set; }
        List<WorkCodeHooks> Hooks { get; }
        bool IsModified { get; set; }
        string Number { get; set; }
        string OutputFullTitle { get; }
        string OutputTitle { get; }
        string Title { get; set; }
        bool ValidForService { get; set; }
        bool ValidForPresence { get; set; }
        bool WriteMessages { get; set; }
        event PropertyChangedEventHandler PropertyChanged;
        void AddFunction(IWorkCode_Function func);
        void RefreshFromDR(DataRow Dr);
        void RemoveFunction(IWorkCode_Function func);
        /// <summary>
        /// Clone receives by ref the record the copy will belong to.
        /// </summary>
        IWorkCode Clone(ref TS_Record NewParent);
    }

    public interface IWorkCode_Function
    {
        int ID { get; set; }
        int DelegateID { get; set; }
        int Order { get; set; }
        string Title { get; set; }
        event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// A function's Clone takes the work code it will belong to, so cloning a work code can
        /// pass the new copy to each function it holds.
        /// </summary>
        IWorkCode_Function Clone(IWorkCode Pe);
        WorkCodeHooks hook { get; set; }
    }
}
