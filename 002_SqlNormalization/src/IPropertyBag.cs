/*
 * Public named-property contract. It covers single values, multi-valued attributes addressed by
 * name or by int index, insertion at a position, removal, copying from another bag, a read-only
 * switch, and raw Hashtable and ArrayList backing stores.
 */
using System.Collections;
namespace SqlNormalization
{
    public interface IPropertyBag
    {
        string GetValue(string name);

        void SetValue(string name, string value);

        string GetAttribute(string name);

        string GetAttribute(string name, int index);

        int GetAttributeCount(string name);

        string[] GetNames();

        string[] GetValues(string name);

        void AddAttribute(string name, string value);

        void InsertAttribute(string name, string value, int index);

        void AddAttribute(int index, string value);

        void InsertAttribute(int index, string value, int position);

        void Remove(string name);

        void CopyFrom(IPropertyBag source);

        void SetReadOnly(bool readOnly);

        bool IsReadOnly();

        /// <summary>
        /// The backing table and list can each be read and replaced as a whole.
        /// </summary>
        Hashtable GetTable();

        void SetTable(Hashtable table);

        ArrayList GetList();

        void SetList(ArrayList list);

        int IndexOf(string name);

        void AppendValue(string name, string value);

        void SetValues(string name, ArrayList values);

        /// <summary>
        /// These int-index overloads mirror the name-based GetAttribute and GetAttributeCount
        /// above.
        /// </summary>
        string GetAttribute(int index);

        string GetAttribute(int index, int position);

        int GetAttributeCount(int index);
    }
}
