/*
 * Holds process-wide settings in static fields with no defaults: strings stay null and flags stay
 * false until other code fills them, and OperacoesProds reads them for every query and request.
 */
using System.Data.SqlClient;

namespace AppFarmaDig.BLL
{
    public static class Param
    {
        public static string loginCliente;
        public static string senhaCliente;
        public static string cod_drugstore;
        public static string tokenAcesso;
        public static string nomeCliente;
        public static string endPoint;
        public static string servidor;
        public static int ultimoProcessamento;
        public static bool descontoClasse;
        public static string dtUltAtualiz;
    }
}
