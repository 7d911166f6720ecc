using System;
using System.Collections.Generic;
using System.Linq;

namespace telvetix
{
    /// <summary>
    /// A node of a tree whose nodes are of type T (departments, projects, areas).
    /// </summary>
    public abstract class TS_TreeNode<T> : ITreeNode<T> where T : TS_TreeNode<T>
    {
        public IList<T> SubNodes { get; set; } = new List<T>();
        public T Parent { get; set; }

        IEnumerable<ITreeNode> ITreeNode._SubNodes
        {
            get => SubNodes;
            set => SubNodes = value.Cast<T>().ToList();
        }

        ITreeNode ITreeNode._Parent
        {
            get => Parent;
            set => Parent = (T)value;
        }

        /// <summary>
        /// Runs the action on this node, then on each node below it, depth first.
        /// </summary>
        public void RecurseDown(Action<T> action)
        {
            action((T)this);
            foreach (T node in SubNodes.ToList())
                node.RecurseDown(action);
        }

        /// <summary>
        /// Runs the action on this node, then on each node above it up to the root.
        /// </summary>
        public void RecurseUp(Action<T> action)
        {
            for (T node = (T)this; node != null; node = node.Parent)
                action(node);
        }

        /// <summary>
        /// Walks from this node up to the root and stops at the first node the test is true for.
        /// </summary>
        public bool RecurseUp(Func<T, bool> test)
        {
            for (T node = (T)this; node != null; node = node.Parent)
                if (test(node))
                    return true;
            return false;
        }
    }

    /// <summary>
    /// A tree held from its top nodes.
    /// </summary>
    public abstract class DataTree<T> where T : TS_TreeNode<T>
    {
        public List<T> TopNodes { get; set; } = new List<T>();

        /// <summary>
        /// Every node of the tree, each top node followed by the nodes below it.
        /// </summary>
        public List<T> ListAllNodes
        {
            get
            {
                var all = new List<T>();
                foreach (T top in TopNodes)
                    top.RecurseDown(all.Add);
                return all;
            }
        }

        /// <summary>
        /// The first node, depth first, that the test is true for; null when none is.
        /// </summary>
        public T Find(Func<T, bool> test)
        {
            return ListAllNodes.FirstOrDefault(test);
        }

        public void ForEach(Action<T> action)
        {
            foreach (T top in TopNodes.ToList())
                top.RecurseDown(action);
        }

        /// <summary>
        /// Walks the tree depth first and stops at the first node the test is true for: true when
        /// there is one.
        /// </summary>
        public bool ForEach(Func<T, bool> test)
        {
            foreach (T node in ListAllNodes)
                if (test(node))
                    return true;
            return false;
        }

        public abstract void FillTree();

        /// <summary>
        /// Fills the tree with the given options; a tree with no options fills as FillTree().
        /// </summary>
        public virtual void FillTree(DTreeUserOptions UserOptions)
        {
            FillTree();
        }
    }

    /// <summary>
    /// What a tree loads with the users of its departments.
    /// </summary>
    public class DTreeUserOptions
    {
        public bool FillUsers = true;
        public bool ShowInactive = false;
        public bool GetPict = false;
        public bool GetBio = false;

        public DTreeUserOptions()
        {
        }

        public DTreeUserOptions(bool fillUsers)
        {
            FillUsers = fillUsers;
        }
    }

    /// <summary>
    /// The tree of areas and devices: the areas of ts_areas under their parents, the devices of
    /// ts_devices under their areas.
    /// </summary>
    public class AreaTree : DataTree<AreaTreeObject>
    {
        public override void FillTree()
        {
            TopNodes.Clear();
            TopNodes.AddRange(ToolKit.mysql.FillDT("SELECT * FROM ts_areas").Rows.Cast<System.Data.DataRow>().Select(r => new AreaTreeObject(new Area(r))));
            TopNodes.AddRange(ToolKit.mysql.FillDT("SELECT * FROM ts_devices").Rows.Cast<System.Data.DataRow>().Select(r => new AreaTreeObject(new CModule.Devices.TS_Device(r))));
            foreach (AreaTreeObject node in TopNodes.ToList())
                if (node.Find_Parent(this))
                {
                    TopNodes.Remove(node);
                    node.Parent.SubNodes.Add(node);
                }
        }
    }
}
