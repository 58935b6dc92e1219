/*
 * BeginTryCommand picks a branch by the command's type, and each path that returns hands back a
 * CompletedAsyncResult carrying true or false, which EndTryCommand unwraps. A save turns the
 * instance data into XML through SerializeInstanceData and stores it in the WorkflowCreator's
 * instance field. A load parses that field and rebuilds the data through DeserializeInstanceData,
 * so the two methods must keep to the same Value element format.
 */
using System;
using System.Activities.DurableInstancing;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.DurableInstancing;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml.Linq;

namespace Nortavex.Workflows
{
    /// <summary>
    /// Instance store that keeps each persisted workflow instance as XML in its own instance row,
    /// through the WorkflowCreator's in-memory instance data: a save writes the XML and the
    /// changed instance fields (status, last activity, bookmarks) to the database, a load reads
    /// the XML back from the row loaded with the instance. A completed instance keeps no XML.
    /// </summary>
    class XmlWorkflowInstanceStore : InstanceStore
    {
        /// <summary>
        /// Column of tbw2WorkflowInstances that holds the persisted instance.
        /// </summary>
        internal const string InstanceXmlField = "WorkflowInstance_InstanceXML";

        /// <summary>
        /// All reads and writes of the XML column go through this object, and SaveInstanceChanges
        /// is called after each field update.
        /// </summary>
        private readonly WorkflowCreator workflowCreator;
        /// <summary>
        /// Created once per store object and bound on each CreateWorkflowOwnerCommand, each time
        /// with a fresh lock token.
        /// </summary>
        private readonly Guid ownerId = Guid.NewGuid();

        public XmlWorkflowInstanceStore(WorkflowCreator workflowCreator)
        {
            this.workflowCreator = workflowCreator;
        }

        protected override IAsyncResult BeginTryCommand(InstancePersistenceContext context, InstancePersistenceCommand command, TimeSpan timeout, AsyncCallback callback, object state)
        {
            if (command is CreateWorkflowOwnerCommand)
            {
                context.BindInstanceOwner(ownerId, Guid.NewGuid());
            }
            else if (command is SaveWorkflowCommand)
            {
                var saveCommand = (SaveWorkflowCommand)command;
                // The instance id from the context's view keys the instance row inside
                // workflowCreator.
                Guid instanceId = context.InstanceView.InstanceId;

                // A completing instance writes null, so no XML is kept. Otherwise the data is
                // written as unformatted text. The field must be set before SaveInstanceChanges so
                // that the same save carries it.
                workflowCreator.SetInstanceFieldValue(instanceId, InstanceXmlField, saveCommand.CompleteInstance ? null : SerializeInstanceData(saveCommand.InstanceData).ToString(SaveOptions.DisableFormatting));
                workflowCreator.SaveInstanceChanges(instanceId);
                // After the write, the context learns whether the instance has completed or was
                // persisted with this data.
                if (saveCommand.CompleteInstance)
                {
                    context.CompletedInstance();
                }
                else
                {
                    context.PersistedInstance(saveCommand.InstanceData);
                }
            }
            else if (command is LoadWorkflowCommand)
            {
                Guid instanceId = context.InstanceView.InstanceId;
                // The as-cast gives null when the field holds no string, and the empty check below
                // treats that like a missing value.
                var xml = workflowCreator.GetInstanceFieldValue(instanceId, InstanceXmlField) as string;
                if (string.IsNullOrEmpty(xml))
                {
                    // With no stored XML, as after completion, the answer is false: the command
                    // counts as not handled and no instance is loaded.
                    return new CompletedAsyncResult<bool>(false, callback, state);
                }
                // The restored data is reported as an Initialized instance, and the metadata
                // arguments are null.
                context.LoadedInstance(InstanceState.Initialized, DeserializeInstanceData(XElement.Parse(xml)), null, null, null);
            }
            else if (!(command is DeleteWorkflowOwnerCommand))
            {
                // Commands other than the four named ones answer false. DeleteWorkflowOwnerCommand
                // reaches the true result below without doing anything.
                return new CompletedAsyncResult<bool>(false, callback, state);
            }

            return new CompletedAsyncResult<bool>(true, callback, state);
        }

        protected override bool EndTryCommand(IAsyncResult result)
        {
            // Returns the bool that BeginTryCommand put into the result.
            return CompletedAsyncResult<bool>.End(result);
        }

        /// <summary>
        /// One Value element per entry, named by the entry's XName: XML values are embedded, text
        /// is kept as text, anything else is binary-serialized as base64.
        /// </summary>
        private static XElement SerializeInstanceData(IDictionary<XName, InstanceValue> instanceData)
        {
            var root = new XElement("InstanceData");
            foreach (var entry in instanceData)
            {
                // XName.ToString gives the expanded form, e.g. "{urn:a}Name", and XName.Get parses
                // that form back on load.
                var element = new XElement("Value", new XAttribute("Name", entry.Key.ToString()));
                object value = entry.Value.Value;
                if (value == null)
                {
                    // Null is marked by Kind alone with no content, so a load can tell it apart
                    // from an empty string.
                    element.Add(new XAttribute("Kind", "Null"));
                }
                else if (value is XElement)
                {
                    // The XElement becomes a child element, and the load takes the first child
                    // back.
                    element.Add(new XAttribute("Kind", "Xml"), value);
                }
                else if (value is string)
                {
                    element.Add(new XAttribute("Kind", "Text"), value);
                }
                else
                {
                    using (var stream = new MemoryStream())
                    {
                        // A value whose type is not serializable makes Serialize throw, and the
                        // whole save then fails.
                        new BinaryFormatter().Serialize(stream, value);
                        element.Add(new XAttribute("Kind", "Binary"), Convert.ToBase64String(stream.ToArray()));
                    }
                }
                root.Add(element);
            }
            return root;
        }

        private static IDictionary<XName, InstanceValue> DeserializeInstanceData(XElement root)
        {
            var instanceData = new Dictionary<XName, InstanceValue>();
            // Only Value elements are read; any other child of the root is ignored.
            foreach (var element in root.Elements("Value"))
            {
                object value;
                // A missing Kind casts to null and, like any unknown kind, falls into the binary
                // branch.
                switch ((string)element.Attribute("Kind"))
                {
                    case "Null":
                        value = null;
                        break;
                    case "Xml":
                        // The first child is copied out of the parsed tree. An Xml entry with no
                        // child throws from First.
                        value = new XElement(element.Elements().First());
                        break;
                    case "Text":
                        // Value joins all the descendant text, which for a Text entry is just the
                        // stored string.
                        value = element.Value;
                        break;
                    default:
                        using (var stream = new MemoryStream(Convert.FromBase64String(element.Value)))
                        {
                            value = new BinaryFormatter().Deserialize(stream);
                        }
                        break;
                }
                // Add throws on a repeated Name. A save never writes one, since its source keys
                // come from a dictionary.
                instanceData.Add(XName.Get((string)element.Attribute("Name")), new InstanceValue(value));
            }
            return instanceData;
        }
    }
}
