// Stands in for Crownwood.Magic.Collections (DotNetMagic): the ordered menu command list that reports its changes.
using System;
using System.Collections;
using System.Collections.Generic;
using Crownwood.Magic.Menus;

namespace Crownwood.Magic.Collections
{
    public class MenuCommandCollection : IEnumerable
    {
        readonly List<MenuCommand> _items = new List<MenuCommand>();
        internal event EventHandler Changed;

        public int Count => _items.Count;
        public MenuCommand this[int index] => _items[index];
        public MenuCommand this[string text] => _items.Find(c => c.Text == text);
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
        public bool Contains(MenuCommand value) => _items.Contains(value);
        public int IndexOf(MenuCommand value) => _items.IndexOf(value);

        public MenuCommand Add(MenuCommand value) { _items.Add(value); OnChanged(); return value; }
        public void AddRange(MenuCommand[] values) { _items.AddRange(values); OnChanged(); }
        public void Insert(int index, MenuCommand value) { _items.Insert(index, value); OnChanged(); }
        public void Remove(MenuCommand value) { if (_items.Remove(value)) OnChanged(); }
        public void Clear() { _items.Clear(); OnChanged(); }
        void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);
    }
}
