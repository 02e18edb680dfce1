/*
 * Data shapes used by the integration: an availability status, an update package, an
 * authentication reply, configuration, incoming orders with customer and items, the local product
 * row built from them, and product payloads. Incoming order fields are kept as strings and parsed
 * only where used: Funcoes.RetornaProduto turns price and quantities into numbers, and GravaPedido
 * parses emissao. PedidosDTO and ProdutoEnvDTO create their nested members in the constructor, so
 * a freshly built object has no null customer, item array or product list.
 */
using System.Collections.Generic;

namespace AppFarmaDig.DTO
{
    public class AppFdigDTO //Objeto para retorno do status de Atendimento < 1 = Indisponivel/1 = Disponivel
    {
            public int statusFarmDig { get; set; }
    }

    public class AtualizacaoDTO
    {
        public string Versao { get; set; }
        public string Dados { get; set; }
    }

    public class AutenticDTO
    {
        public string cod_drugstore { get; set; }
        public string access_token { get; set; }
        public string error { get; set; }
    }

    public class ConfigDTO
    {
        public string LoginCliente { get; set; }
        public string SenhaCliente { get; set; }
        public string NomeCliente { get; set; }
        public string Endpoint { get; set; }
        public string Servidor { get; set; }
        public bool DescontoClasse { get; set; }
    }

    public class PedidosDTO
    {
        /// <summary>
        /// Stored as NumPed in PedOnLine and used by GravaPedido's duplicate check together with
        /// Integracao 'FDIGITAL'.
        /// </summary>
        public int numero { get; set; }
        /// <summary>
        /// Parsed with DateTime.Parse by GravaPedido, so it must be readable in the current culture
        /// or the save fails and is logged.
        /// </summary>
        public string emissao { get; set; }
        public string receber_em_casa { get; set; }
        public string timeout_pedido { get; set; }
        public _cliente cliente { get; set; }
        public _itens[] itens { get; set; }

        public PedidosDTO()
        {
            cliente = new _cliente();
            // An empty array rather than null, so loops over itens run zero times for an order
            // with no items.
            itens = new _itens[0];
        }

        public class _cliente
        {
            public string cpf { get; set; }
            public string nome { get; set; }
            public string endereco { get; set; }
            public string numero { get; set; }
            public string complemento { get; set; }
            public string pontoReferencia { get; set; }
            public string bairro { get; set; }
            public string cidade { get; set; }
            public string uf { get; set; }
            public string celular { get; set; }
            public string telefone { get; set; }
            public string email { get; set; }
        }

        public class _itens
        {
            /// <summary>
            /// Matched against Produto.CodFDig by RetornaProduto; an unknown id makes that lookup
            /// return null.
            /// </summary>
            public string id { get; set; }
            public string cod_product { get; set; }
            public string ean_code { get; set; }
            /// <summary>
            /// price is parsed as double, quant_vendida and quant_diaria as int; their line total
            /// is price times quant_vendida, and a quant_diaria of 0 or less becomes "1".
            /// </summary>
            public string price { get; set; }
            public string quant_vendida { get; set; }
            public string quant_diaria { get; set; }
        }
    }

    /// <summary>
    /// Filled by position from one pipe-delimited Produto row; quantidade, qtdiaria and total come
    /// from the order item instead of the table, and every value stays a string.
    /// </summary>
    public class ProdutoDTO
    {
        public string codigo { get; set; }
        public string codbarras { get; set; }
        public string ncm { get; set; }
        public string cst { get; set; }
        public string descricao { get; set; }
        public string unidade { get; set; }
        public string classe { get; set; }
        public string subclasse { get; set; }
        public string fabricante { get; set; }
        public string custo { get; set; }
        public string preco { get; set; }
        public string desconto { get; set; }
        public string quantidade { get; set; }
        public string total { get; set; }
        public string icms { get; set; }
        public string uso_continuo { get; set; }
        public string qtdiaria { get; set; }
        public string qtunidades { get; set; }
        public string lista { get; set; }
        public string fatorimpostof { get; set; }
        public string fatorimpostoe { get; set; }
        public string cest { get; set; }
        public string cfop { get; set; }
    }

    public class ProdutoEnvDTO
    {
        public string cod_drugstore { get; set; }
        public List<produto> products { get; set; }

        public ProdutoEnvDTO()
        {
            // The list exists from construction, so products.Add works at once.
            products = new List<produto>();
        }

        public class produto
        {
            public string cod_drugstore { get; set; }
            public int cod_product { get; set; }
            public string img_photo { get; set; }
            public string ean_code { get; set; }
            public string manufacturer { get; set; }
            public string product_description { get; set; }
            public string product_name { get; set; }
            public string unity { get; set; }
            public string unity_type { get; set; }
            public string category { get; set; }
            public int stock { get; set; }
            public decimal price { get; set; }
            public decimal priceOffer { get; set; }
            public bool active { get; set; }
            public string distribution_type { get; set; }
            public bool uso_continuo { get; set; }
        }

    }

    /// <summary>
    /// Same fields as ProdutoEnvDTO.produto, plus id.
    /// </summary>
    public class ProdutoPutDTO
    {
        public string cod_drugstore { get; set; }
        public int cod_product { get; set; }
        public string id { get; set; }
        public string img_photo { get; set; }
        public string ean_code { get; set; }
        public string manufacturer { get; set; }
        public string product_description { get; set; }
        public string product_name { get; set; }
        public string unity { get; set; }
        public string unity_type { get; set; }
        public string category { get; set; }
        public int stock { get; set; }
        public decimal price { get; set; }
        public decimal priceOffer { get; set; }
        public bool active { get; set; }
        public string distribution_type { get; set; }
        public bool uso_continuo { get; set; }

    }

    /// <summary>
    /// Holds only id and cod_product.
    /// </summary>
    public class ProdutoRetDTO
    {

        public int id { get; set; }
        public int cod_product { get; set; }

    }
}
