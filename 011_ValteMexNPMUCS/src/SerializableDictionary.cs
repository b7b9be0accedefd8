/*
 * Lets XmlSerializer write and read a dictionary. WriteXml emits one item element per pair,
 * wrapping a key and a value element, each holding the XmlSerializer output of TKey or TValue.
 * ReadXml walks the same shape back and adds the pairs in document order. The caller's serializer
 * writes the outer element, but ReadXml consumes that element's start and end tags itself.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace ValteMex.NPM.UCS
{
    /// <summary>
    /// A dictionary that XmlSerializer can write and read: one item element per pair, holding a key
    /// and a value element.
    /// </summary>
    public class SerializableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, IXmlSerializable
    {
        private const string ItemElement = "item";
        private const string KeyElement = "key";
        private const string ValueElement = "value";

        /// <summary>
        /// The copy uses the default key comparer, whatever comparer the source dictionary has.
        /// </summary>
        public static SerializableDictionary<TKey, TValue> FromDictionary(IDictionary<TKey, TValue> dictionary)
        {
            var result = new SerializableDictionary<TKey, TValue>();
            foreach (var pair in dictionary)
            {
                result.Add(pair.Key, pair.Value);
            }
            return result;
        }

        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            var keySerializer = new XmlSerializer(typeof(TKey));
            var valueSerializer = new XmlSerializer(typeof(TValue));

            // Must be read before ReadStartElement, because an empty wrapper such as <dict/> has
            // no end tag to consume later.
            bool isEmpty = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (isEmpty)
            {
                return;
            }

            reader.MoveToContent();
            // Runs until the wrapper's end tag; each item must hold key then value in that order,
            // and a repeated key makes Add throw, which ends the read.
            while (reader.NodeType == XmlNodeType.Element)
            {
                reader.ReadStartElement(ItemElement);
                reader.ReadStartElement(KeyElement);
                var key = (TKey)keySerializer.Deserialize(reader);
                reader.ReadEndElement();
                reader.ReadStartElement(ValueElement);
                var value = (TValue)valueSerializer.Deserialize(reader);
                reader.ReadEndElement();
                reader.ReadEndElement();
                Add(key, value);
                // Skips whitespace so the loop test sees the next item or the closing tag.
                reader.MoveToContent();
            }
            reader.ReadEndElement();
        }

        public void WriteXml(XmlWriter writer)
        {
            var keySerializer = new XmlSerializer(typeof(TKey));
            var valueSerializer = new XmlSerializer(typeof(TValue));

            foreach (var pair in this)
            {
                writer.WriteStartElement(ItemElement);
                writer.WriteStartElement(KeyElement);
                keySerializer.Serialize(writer, pair.Key);
                writer.WriteEndElement();
                writer.WriteStartElement(ValueElement);
                valueSerializer.Serialize(writer, pair.Value);
                writer.WriteEndElement();
                writer.WriteEndElement();
            }
        }
    }
}
