using System.Collections.Generic;

namespace telvetix
{
    /// <summary>
    /// Struttura per gestione alberi aed aree
    /// </summary>
    public interface ITreeNode
    {
        /// <summary>
        /// Untyped view of the node, letting generic and non-generic trees be walked the same way.
        /// </summary>
        IEnumerable<ITreeNode> _SubNodes { get; set; }
        ITreeNode _Parent { get; set; }
    }

    public interface ITreeNode<T> : ITreeNode where T:ITreeNode
    {
        /// <summary>
        /// Typed view of the same node links, where T is the concrete node type.
        /// </summary>
        IList<T> SubNodes { get; set; }
        T Parent { get; set; }
    }
}
