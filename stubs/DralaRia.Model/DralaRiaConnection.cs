// Stands in for SQL Server and the DralaRia.Model EF model (DralaRiaConnection) that R3 reads: in-memory sets with Find by key, and raw tables that Database.SqlQuery reads.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;
using DralaRia.Common.Enums;

namespace DralaRia.Model.EF
{
    public class DralaRiaConnection
    {
        public Database Database { get; } = new Database();
        public DbSet<RndvAu> RndvAu { get; } = new DbSet<RndvAu>(null);
        public DbSet<RndvPrAu> RndvPrAu { get; } = new DbSet<RndvPrAu>(null);
        public DbSet<RndvPr> RndvPr { get; } = new DbSet<RndvPr>(null);
        public DbSet<RndvSs> RndvSs { get; } = new DbSet<RndvSs>(r => new object[] { r.SS });
        public DbSet<RndvUnit> RndvUnit { get; } = new DbSet<RndvUnit>(null);
        public DbSet<RndvUnitLang> RndvUnitLang { get; } = new DbSet<RndvUnitLang>(r => new object[] { r.UNIT_ID, r.LANG_ID });
    }

    public class DbSet<T> : IEnumerable<T>
    {
        private readonly List<T> rows = new List<T>();
        private readonly Func<T, object[]> key;
        public DbSet(Func<T, object[]> key) { this.key = key; }
        public void Add(T row) => rows.Add(row);
        /// <summary>
        /// Find compares the key delegate's values in order with the arguments, so the sets built
        /// with a null key delegate throw NullReferenceException here, whereas Entity Framework
        /// finds by the entity's primary key.
        /// </summary>
        public T Find(params object[] keyValues) => rows.FirstOrDefault(r => key(r).SequenceEqual(keyValues));
        public IEnumerator<T> GetEnumerator() => rows.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Database
    {
        // Rows of each table by "schema.table"; a row is any object whose properties are the columns.
        public Dictionary<string, List<object>> Tables { get; } = new Dictionary<string, List<object>>();

        public IEnumerable<T> SqlQuery<T>(string sql, params object[] parameters)
        {
            // Only a single-table SELECT of * or one column, with at most one equality WHERE on an
            // @parameter, is understood; any other SQL throws NotSupportedException, whereas
            // Entity Framework sends the text to the server.
            var m = Regex.Match(sql, @"^SELECT (\*|\w+) FROM \[(\w+)\]\.\[(\w+)\](?: WHERE \[(\w+)\] = (@\w+))?$");
            if (!m.Success)
                throw new NotSupportedException(sql);
            if (!Tables.TryGetValue(m.Groups[2].Value + "." + m.Groups[3].Value, out var rows))
                throw new InvalidOperationException("Invalid object name '" + m.Groups[3].Value + "'.");
            var value = m.Groups[4].Success ? parameters.Cast<SqlParameter>().Single(p => p.ParameterName == m.Groups[5].Value).Value : null;
            return rows.Where(r => !m.Groups[4].Success || Equals(Column(r, m.Groups[4].Value), value))
                .Select(r => m.Groups[1].Value == "*" ? Map<T>(r) : (T)Column(r, m.Groups[1].Value)).ToList();
        }

        private static object Column(object row, string name) => row.GetType().GetProperty(name).GetValue(row);

        private static T Map<T>(object row)
        {
            var item = Activator.CreateInstance<T>();
            foreach (var p in typeof(T).GetProperties())
                p.SetValue(item, Column(row, p.Name));
            return item;
        }
    }

    public class RndvAu
    {
        public int AU { get; set; }
        public string SHORT_DESC { get; set; }
        public int VERSION { get; set; }
    }

    public class RndvPrAu
    {
        public string PR { get; set; }
        public int AU { get; set; }
        public int VERSION { get; set; }
        public string VALUE { get; set; }
    }

    public class RndvPr
    {
        public string PR { get; set; }
        public int VERSION { get; set; }
        public int SS { get; set; }
        public NullableBool ACTIVE { get; set; }
        public string UNIT { get; set; }
    }

    public class RndvSs
    {
        public int SS { get; set; }
    }

    public class RndvUnit
    {
        public int UNIT_ID { get; set; }
        public string UNIT_MAIN { get; set; }
    }

    public class RndvUnitLang
    {
        public int UNIT_ID { get; set; }
        public int LANG_ID { get; set; }
        public string UNIT { get; set; }
    }
}
