/*
 * Defines a DelegatingLogger subclass that only passes its factory and name to the base.
 */
namespace SqlNormalization { using System; using EvdeFen.Sql; using System.Collections;


using System.Data.Common;

class ConnectionBoundCollection : DelegatingLogger { public ConnectionBoundCollection( LogFactory factory, string name ) : base ( factory, name ) { } }
}
