// SQL Server stand-in (test and example use only): the contract between the TDS front end
// (Tds*.cs) and the T-SQL engine (Engine*.cs). Not part of the product.
using System;
using System.Collections.Generic;

namespace SqlStandIn
{
    /// <summary>Column types the stand-in sends back; values in rows are int, long, decimal,
    /// string, DateTime, double, bool, or null.</summary>
    public enum SqlType { Int, BigInt, Decimal, NVarChar, DateTime, Float, Bit }

    public sealed class ResultColumn
    {
        public string Name = "";
        public SqlType Type;
        public byte Precision = 38, Scale;   // for Decimal
    }

    /// <summary>One item of a batch's answer, in order: a result set, or a statement's DONE with its row count.</summary>
    public abstract class BatchItem { }

    public sealed class ResultSet : BatchItem
    {
        public List<ResultColumn> Columns = new List<ResultColumn>();
        public List<object?[]> Rows = new List<object?[]>();
    }

    /// <summary>A statement that returned no rows: INSERT/UPDATE/DELETE give a count, others none.</summary>
    public sealed class StatementDone : BatchItem
    {
        public int? RowCount;
    }

    /// <summary>Thrown by the engine for a T-SQL error; the front end sends it as an ERROR token.</summary>
    public sealed class SqlErrorException : Exception
    {
        public int Number;
        public SqlErrorException(int number, string message) : base(message) { Number = number; }
    }

    public sealed class BatchParameter
    {
        public string Name = "";      // with the @
        public object? Value;         // null for NULL; int, long, decimal, string, DateTime, double, bool
    }

    // The engine provides (Engine*.cs):
    //   public sealed class Database { public Database(string schemaScript); public Session OpenSession(); }
    //   public sealed class Session {
    //       // Runs a batch; appends one item a statement to output as it goes; on a T-SQL error
    //       // throws SqlErrorException, leaving the items of the statements before it in output.
    //       public void Execute(string sql, IList<BatchParameter> parameters, List<BatchItem> output);
    //       public void Begin(string name, bool snapshot = false); public void Commit(); public void Rollback();
    //       public bool InTransaction { get; }
    //   }
    // One Session a connection; many sessions run at once on one Database (the engine locks per batch).
}
