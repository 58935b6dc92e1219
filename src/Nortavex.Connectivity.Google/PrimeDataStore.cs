/*
 * Holds Google API data-store entries in memory as XML strings keyed by string, so the whole store
 * can be exported as one XML text and rebuilt from it later. StoreAsync serializes each value to
 * XML and GetAsync deserializes it. StoreAsync, DeleteAsync and ClearAsync all raise
 * DataStoreChanged with a fresh export, the external connector id and the mail user name. Every
 * method does its work synchronously and returns a task that has already completed.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Xml;
using Google.Apis.Util.Store;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Google
{
  public class PrimeDataStore : IDataStore
  {
    readonly static TraceSource ts = new TraceSource("Connectivity.Google");

    /// <summary>
    /// A dictionary that XmlSerializer can read and write: each entry becomes an item element
    /// holding key and value elements, under a dictionary root.
    /// </summary>
    [XmlRoot("dictionary")]
    public class SerializableDictionary<TKey, TValue>
        : Dictionary<TKey, TValue>, IXmlSerializable
    {
      #region IXmlSerializable member's
      public XmlSchema GetSchema()
      {
        return (null);
      }

      public void ReadXml(XmlReader reader)
      {
        XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
        XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

        // An empty dictionary element has no end tag, so reading must stop right after consuming
        // it.
        bool wasEmpty = reader.IsEmptyElement;
        reader.Read();

        if (wasEmpty)
          return;

        // Reads items until the dictionary's end tag, with MoveToContent skipping whitespace
        // between items. A repeated key makes Add throw.
        while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
        {

          reader.ReadStartElement("item");

          reader.ReadStartElement("key");
          TKey key = (TKey)keySerializer.Deserialize(reader);
          reader.ReadEndElement();

          reader.ReadStartElement("value");
          TValue value = (TValue)valueSerializer.Deserialize(reader);
          reader.ReadEndElement();

          this.Add(key, value);

          reader.ReadEndElement();
          reader.MoveToContent();
        }
        // Consumes the dictionary end tag so the reader is left positioned after this element.
        reader.ReadEndElement();
      }

      public void WriteXml(XmlWriter writer)
      {
        XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
        XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

        foreach (TKey key in this.Keys)
        {
          writer.WriteStartElement("item");

          writer.WriteStartElement("key");
          keySerializer.Serialize(writer, key);
          writer.WriteEndElement();

          writer.WriteStartElement("value");
          TValue value = this[key];
          valueSerializer.Serialize(writer, value);
          writer.WriteEndElement();

          writer.WriteEndElement();
        }
      }

      #endregion
    }

    public event EventHandler<DataStoreChangedEventArgs> DataStoreChanged;

    /// <summary>
    /// Values are serialized XML strings rather than objects, so one string dictionary can hold any
    /// type T.
    /// </summary>
    private SerializableDictionary<string, string> storage;
    private readonly long identifier;
    private readonly string mailUserName;

    public PrimeDataStore(long identifier, string mailUserName, string str)
    {
      this.identifier = identifier;
      this.mailUserName = mailUserName;

      // Null or empty input starts an empty store, and anything else is parsed as the XML that
      // Export writes.
      if (string.IsNullOrEmpty(str))
      {
        storage = new SerializableDictionary<string, string>();
      }
      else
      {
        XmlSerializer s = new XmlSerializer(typeof(SerializableDictionary<string, string>));

        using (var reader = new StringReader(str))
        {
          storage = (SerializableDictionary<string, string>)s.Deserialize(reader);
        }
      }
    }

    public Task StoreAsync<T>(string key, T value)
    {
      if (string.IsNullOrEmpty(key))
      {
        throw new ArgumentException("Key MUST have a value");
      }

      XmlSerializer s = new XmlSerializer(typeof(T));

      using (StringWriter w = new StringWriter())
      {
        s.Serialize(w, value);

        string serialized = w.ToString();

        // Overwrites any existing entry for the key.
        storage[key] = serialized;
      }

      CallDataStoreChanged();

      return Task.FromResult(0);
    }

    public Task DeleteAsync<T>(string key)
    {
      if (string.IsNullOrEmpty(key))
      {
        throw new ArgumentException("Key MUST have a value");
      }

      if (storage.ContainsKey(key))
      {
        storage.Remove(key);
      }

      // The event is raised even when the key was absent.
      CallDataStoreChanged();

      return Task.FromResult(0);
    }

    public Task<T> GetAsync<T>(string key)
    {
      if (string.IsNullOrEmpty(key))
      {
        throw new ArgumentException("Key MUST have a value");
      }

      var tcs = new TaskCompletionSource<T>();

      string serialized;
      if (storage.TryGetValue(key, out serialized))
      {
        try
        {
          XmlSerializer s = new XmlSerializer(typeof(T));

          using (StringReader r = new StringReader(serialized))
          {
            T result = (T)s.Deserialize(r);
            tcs.SetResult(result);
          }
        }
        catch (Exception ex)
        {
          // An entry that cannot be read as T is logged and removed, so a later call finds nothing
          // instead of failing again. The faulted task still reports this error.
          ts.Error1(ex, $"Failed to deserialize value of key [{key}] to type [{typeof(T)}]");

          try
          {
            DeleteAsync<T>(key);
          }
          catch (Exception) { } // ignore and move to the exception thown down below

          tcs.SetException(ex);
        }
      }
      else
      {
        // A missing key yields default(T), for example null for TokenResponse.
        tcs.SetResult(default(T));
      }

      return tcs.Task;
    }

    public Task ClearAsync()
    {
      // Replaces the dictionary rather than clearing it.
      storage = new SerializableDictionary<string, string>();

      CallDataStoreChanged();

      return Task.FromResult(0);
    }

    public string Export()
    {
      XmlSerializer s = new XmlSerializer(typeof(SerializableDictionary<string, string>));

      using (var writer = new StringWriter())
      {
        s.Serialize(writer, this.storage);

        return writer.ToString();
      }
    }

    private void CallDataStoreChanged()
    {
      // The args export the store when the event is raised, so handlers see the state right after
      // this change.
      DataStoreChanged?.Invoke(this, new DataStoreChangedEventArgs(identifier, this, mailUserName));
    }
  }

  public class DataStoreChangedEventArgs : EventArgs
  {
    public long ExternalConnectorUsedId { get; private set; }
    public string DataStoreData { get; private set; }
    public string MailUserName { get; private set; }

    public DataStoreChangedEventArgs(long externalConnectorUsedId, PrimeDataStore dataStore, string mailUserName)
    {
      ExternalConnectorUsedId = externalConnectorUsedId;
      DataStoreData = dataStore.Export();
      MailUserName = mailUserName;
    }
  }

}
