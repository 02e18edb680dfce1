/*
 * Runs SQL against one SQL Server database through a connection string built once, in the
 * constructor, from server, database, user and password with a 15-second connect timeout. Each
 * call opens its own connection, runs the text exactly as given, and disposes everything before it
 * returns, so nothing is kept between calls. The read methods differ only in the shape of the
 * result: the first column of the first row, the first row joined by "|", or a whole DataTable.
 * ExecutaSql runs several statements on one connection, and VerificaBdRemoto only tries to open a
 * connection to another host with the same credentials.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace AppFarmaDig.BLL
{
    /// <summary>
    /// Access to one SQL Server database. No method throws: a failure goes to the log and the
    /// empty value ("", 0, an empty table, false) comes back.
    /// </summary>
    public class OperacoesBD
    {
        private readonly string banco;
        private readonly string usuario;
        private readonly string senha;
        private readonly string conexao;

        public OperacoesBD(string servidor, string banco, string usuario, string senha)
        {
            this.banco = banco;
            this.usuario = usuario;
            this.senha = senha;
            // MontaConexao reads banco, usuario and senha from the fields, so they must be
            // assigned before this call.
            conexao = MontaConexao(servidor, 15);
        }

        private string MontaConexao(string servidor, int timeout)
        {
            // A null server becomes "" because the builder's DataSource setter rejects null.
            var builder = new SqlConnectionStringBuilder
            {
                DataSource = servidor ?? "",
                InitialCatalog = banco,
                UserID = usuario,
                Password = senha,
                ConnectTimeout = timeout
            };
            return builder.ConnectionString;
        }

        #region Primeira Coluna da Primeira Linha
        public string ExecutaSqlRet(string sql)
        {
            try
            {
                using (var cn = new SqlConnection(conexao))
                using (var cmd = new SqlCommand(sql, cn))
                {
                    cn.Open();
                    // ExecuteScalar gives null when there are no rows and DBNull when the first
                    // column is NULL; both end up as "" (DBNull.ToString() is empty).
                    var ret = cmd.ExecuteScalar();
                    return ret == null ? "" : ret.ToString();
                }
            }
            catch (Exception ex)
            {
                // The error message and the SQL text, joined by a carriage return, go to
                // Funcoes.CriaLog under "erro_bd".
                Funcoes.CriaLog("erro_bd", ex.Message + "\r" + sql);
                return "";
            }
        }
        #endregion

        #region Executa Comandos Separados por sep
        public int ExecutaSql(string sql, char sep)
        {
            try
            {
                int linhas = 0;
                using (var cn = new SqlConnection(conexao))
                {
                    cn.Open();
                    // Every occurrence of sep splits the text, even inside a quoted literal, so
                    // sep must not appear in the SQL itself. Blank pieces, such as the one after a
                    // trailing separator, are skipped.
                    foreach (var comando in sql.Split(sep))
                    {
                        if (comando.Trim() == "") continue;
                        using (var cmd = new SqlCommand(comando, cn))
                            linhas += cmd.ExecuteNonQuery();
                    }
                }
                return linhas;
            }
            catch (Exception ex)
            {
                Funcoes.CriaLog("erro_bd", ex.Message + "\r" + sql);
                return 0;
            }
        }
        #endregion

        #region Primeira Linha com Colunas Separadas por |
        public string RetornaReader(string sql)
        {
            try
            {
                using (var cn = new SqlConnection(conexao))
                using (var cmd = new SqlCommand(sql, cn))
                {
                    cn.Open();
                    using (var reader = cmd.ExecuteReader())
                    {
                        // No row gives "", the same as a single column holding an empty value.
                        if (!reader.Read()) return "";
                        var colunas = new string[reader.FieldCount];
                        // A NULL column becomes an empty field: the row (1, NULL, "x") gives
                        // "1||x". Only the first row is read.
                        for (int i = 0; i < reader.FieldCount; i++)
                            colunas[i] = reader[i].ToString();
                        return string.Join("|", colunas);
                    }
                }
            }
            catch (Exception ex)
            {
                Funcoes.CriaLog("erro_bd", ex.Message + "\r" + sql);
                return "";
            }
        }
        #endregion

        #region Tabela
        public DataTable RetornaTable(string sql)
        {
            var tabela = new DataTable();
            try
            {
                // The adapter opens and closes the connection by itself. After a failure the table
                // is still returned, and it is logged like the other errors.
                using (var da = new SqlDataAdapter(sql, conexao))
                    da.Fill(tabela);
            }
            catch (Exception ex)
            {
                Funcoes.CriaLog("erro_bd", ex.Message + "\r" + sql);
            }
            return tabela;
        }
        #endregion

        #region Verifica se o Banco Responde no Host
        public bool VerificaBdRemoto(string host)
        {
            try
            {
                // Same database and credentials, but the given host and a 5-second timeout instead
                // of 15. The connection is only opened and then disposed.
                using (var cn = new SqlConnection(MontaConexao(host, 5)))
                {
                    cn.Open();
                    return true;
                }
            }
            catch (Exception ex)
            {
                Funcoes.CriaLog("erro_bd", ex.Message + "\r" + host);
                return false;
            }
        }
        #endregion
    }
}
