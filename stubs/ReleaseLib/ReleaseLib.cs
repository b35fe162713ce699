// Stand-in for Galtarix.ReleaseLib, the capture host's release library, which is not here.
// Holds the members that the export and its COM classes call: return values, link source types,
// the setup data of a batch class and the release data of one document, with links, index
// fields, values and custom properties kept in memory. The host example (stubs/CaptureHost)
// fills them from a plain file and writes back what Apply saved.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Galtarix.ReleaseLib
{
    public enum KfxReturnValue { KfxRET_ERROR = -1, KFX_SUCCESS = 0, KFX_ERROR = 1, KFX_E_FAILURE = 2 }

    public enum KfxInfoReturnValue { KFXINFO_ERROR = 1 }

    public enum KfxLinkSourceType { KfxLinkSourceText, KfxLinkSourceFields }

    public enum KfxActionValue { KFX_REL_INDEXFIELD_DELETE = 1 }

    /// <summary>The capture data type of an index field.</summary>
    public enum KfxDataType { Text, Integer, Decimal, Date }

    public interface ILink
    {
        string Source { get; }
        KfxLinkSourceType SourceType { get; }
        string Destination { get; }
    }

    public interface IIndexField
    {
        string Name { get; }
        string TableName { get; }
    }

    public interface IValue
    {
        string Destination { get; }
        KfxLinkSourceType SourceType { get; }
        string Value { get; }
        KfxDataType DataType { get; }
    }

    public class Link : ILink
    {
        public string Source { get; set; }
        public KfxLinkSourceType SourceType { get; set; }
        public string Destination { get; set; }
    }

    public class IndexField : IIndexField
    {
        public string Name { get; set; }
        public string TableName { get; set; }
        public KfxDataType DataType { get; set; }
    }

    public class ReleaseValue : IValue
    {
        public string Destination { get; set; }
        public KfxLinkSourceType SourceType { get; set; }
        public string Value { get; set; }
        public KfxDataType DataType { get; set; }
    }

    /// <summary>
    /// A host collection: it may be changed while it is enumerated, since each enumeration walks a
    /// copy.
    /// </summary>
    public class HostCollection<T> : IEnumerable<T>
    {
        protected readonly List<T> m_items = new List<T>();

        public void RemoveAll() { m_items.Clear(); }

        public IEnumerator<T> GetEnumerator() { return m_items.ToList().GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class Links : HostCollection<ILink>
    {
        public void Add(string strSource, KfxLinkSourceType eSourceType, string strDestination)
        {
            m_items.Add(new Link { Source = strSource, SourceType = eSourceType, Destination = strDestination });
        }

        public void Remove(string strDestination) { m_items.RemoveAll(l => l.Destination == strDestination); }
    }

    public class CustomProperties : HostCollection<KeyValuePair<string, string>>
    {
        public void Add(string strName, string strValue)
        {
            m_items.Add(new KeyValuePair<string, string>(strName, strValue));
        }

        public void Remove(string strName) { m_items.RemoveAll(p => p.Key == strName); }
    }

    /// <summary>The setup data of a batch class, as the host hands it to the setup script.</summary>
    public interface IReleaseSetupData
    {
        string Name { get; set; }
        int New { get; }
        string ConnectString { get; set; }
        string UserName { get; set; }
        string Password { get; set; }
        CustomProperties CustomProperties { get; }
        Links Links { get; }
        IEnumerable<IIndexField> IndexFields { get; }
        void Apply();
    }

    /// <summary>The release data of one document, as the host hands it to the release script.</summary>
    public interface IReleaseData
    {
        string ConnectString { get; }
        string UserName { get; }
        string Password { get; }
        CustomProperties CustomProperties { get; }
        IEnumerable<IValue> Values { get; }
        void SendMessage(string strMessage, int nCode, KfxInfoReturnValue eType);
    }

    public class ReleaseSetupData : IReleaseSetupData
    {
        public string Name { get; set; }
        public int New { get; set; }
        public string ConnectString { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public CustomProperties CustomProperties { get; } = new CustomProperties();
        public Links Links { get; } = new Links();
        public List<IndexField> IndexFieldList { get; } = new List<IndexField>();
        public IEnumerable<IIndexField> IndexFields { get { return IndexFieldList; } }

        /// <summary>Raised by Apply, so that the host stores the setup.</summary>
        public event Action Applied;

        public void Apply()
        {
            New = 0;
            if (Applied != null) Applied();
        }
    }

    public class ReleaseData : IReleaseData
    {
        public string ConnectString { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public CustomProperties CustomProperties { get; set; }
        public List<ReleaseValue> ValueList { get; } = new List<ReleaseValue>();
        public IEnumerable<IValue> Values { get { return ValueList; } }
        public List<string> Messages { get; } = new List<string>();

        public void SendMessage(string strMessage, int nCode, KfxInfoReturnValue eType)
        {
            Messages.Add(eType + ": " + strMessage);
        }
    }
}
