using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Nexus.Utilities
{
    /// <summary>
    /// A node of a tree. Enumerating a node yields it and then every node below it, depth first,
    /// children in the order they were added.
    /// </summary>
    public class TreeNode<T> : IEnumerable<TreeNode<T>>
    {
        public T Data { get; set; }
        public TreeNode<T> Parent { get; private set; }
        public List<TreeNode<T>> Children { get; } = new List<TreeNode<T>>();
        /// <summary>
        /// 0 for the root, one more for each level below it.
        /// </summary>
        public int Level => Parent == null ? 0 : Parent.Level + 1;

        public TreeNode(T Data)
        {
            this.Data = Data;
        }

        public TreeNode<T> AddChild(T Child)
        {
            var Node = new TreeNode<T>(Child) { Parent = this };
            Children.Add(Node);
            return Node;
        }

        /// <summary>
        /// First node in enumeration order that matches, or null.
        /// </summary>
        public TreeNode<T> FindTreeNode(Func<TreeNode<T>, bool> Predicate) => this.FirstOrDefault(Predicate);

        public IEnumerator<TreeNode<T>> GetEnumerator()
        {
            yield return this;
            foreach (var Child in Children)
                foreach (var Node in Child)
                    yield return Node;
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
