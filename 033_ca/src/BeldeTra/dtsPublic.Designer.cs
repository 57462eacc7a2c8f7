// Typed data set dtsPublic: the tables and queries that the service reads and writes (hand-written in the form the
// designer gives, because the designer files are not in the repository).
using System;
using System.Data;
using System.Data.SqlClient;

namespace BeldeTra
{
    public partial class dtsPublic : DataSet
    {
        public dtsPublic()
        {
            DataSetName = "dtsPublic";
        }
    }
}

namespace BeldeTra.dtsPublicTableAdapters
{
}
