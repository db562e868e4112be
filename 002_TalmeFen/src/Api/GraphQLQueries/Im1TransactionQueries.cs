namespace TalmeFen.Api.GraphQLQueries
{
    /// <summary>
    /// (operation name, query text) of the IM1 transaction log.
    /// </summary>
    public static class Im1TransactionQueries
    {
        public static readonly (string name, string query) RecordIm1Transaction = ("recordIm1Transaction", @"
            mutation recordIm1Transaction($insert: Im1TransactionInput!) {
                recordIm1Transaction(insert: $insert) {
                    id
                }
            }
        ");
    }
}
