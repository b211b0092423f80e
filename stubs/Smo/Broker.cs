// Stand-in for SQL Server Management Objects (SMO), written for this project (see Common.cs).
using System.Collections.Generic;

namespace Microsoft.SqlServer.Management.Smo.Broker
{
    public class ServiceBroker : SqlSmoObject
    {
        internal override string UrnSegment
        {
            get { return "ServiceBroker"; }
        }

        public SmoCollection<MessageType> MessageTypes
        {
            get { return Collect<MessageType>("SELECT message_type_id AS id, name, CASE WHEN message_type_id < 65536 THEN 1 ELSE 0 END AS is_system FROM sys.service_message_types"); }
        }

        public SmoCollection<ServiceContract> ServiceContracts
        {
            get { return Collect<ServiceContract>("SELECT service_contract_id AS id, name, CASE WHEN service_contract_id < 65536 THEN 1 ELSE 0 END AS is_system FROM sys.service_contracts"); }
        }

        public SmoCollection<ServiceQueue> Queues
        {
            get { return Collect<ServiceQueue>("SELECT object_id AS id, name, SCHEMA_NAME(schema_id) AS [schema], is_ms_shipped AS is_system FROM sys.service_queues"); }
        }

        public SmoCollection<BrokerService> Services
        {
            get { return Collect<BrokerService>("SELECT service_id AS id, name, CASE WHEN service_id < 65536 THEN 1 ELSE 0 END AS is_system FROM sys.services"); }
        }

        public SmoCollection<ServiceRoute> Routes
        {
            get { return Collect<ServiceRoute>("SELECT route_id AS id, name FROM sys.routes"); }
        }

        public SmoCollection<RemoteServiceBinding> RemoteServiceBindings
        {
            get { return Collect<RemoteServiceBinding>("SELECT remote_service_binding_id AS id, name FROM sys.remote_service_bindings"); }
        }

        public SmoCollection<BrokerPriority> Priorities
        {
            get { return Collect<BrokerPriority>("SELECT priority_id AS id, name FROM sys.conversation_priorities"); }
        }
    }

    public class MessageType : NamedSmoObject
    {
        internal override string LevelType { get { return "MESSAGE TYPE"; } }
    }

    public class ServiceContract : NamedSmoObject
    {
        internal override string LevelType { get { return "CONTRACT"; } }
    }

    public class ServiceQueue : ScriptSchemaObjectBase
    {
        internal override string LevelType { get { return "QUEUE"; } }
    }

    public class BrokerService : NamedSmoObject
    {
        internal override string LevelType { get { return "SERVICE"; } }
    }

    public class ServiceRoute : NamedSmoObject
    {
        internal override string LevelType { get { return "ROUTE"; } }
    }

    public class RemoteServiceBinding : NamedSmoObject
    {
        internal override string LevelType { get { return "REMOTE SERVICE BINDING"; } }
    }

    public class BrokerPriority : NamedSmoObject
    {
    }
}

namespace Microsoft.SqlServer.Management.Smo.Agent
{
    public class JobServer : SqlSmoObject
    {
        internal override string UrnSegment
        {
            get { return "JobServer"; }
        }

        public SmoCollection<Alert> Alerts
        {
            get { return Collect<Alert>("SELECT id, name FROM msdb.dbo.sysalerts"); }
        }
    }

    public class Alert : NamedSmoObject
    {
    }
}
