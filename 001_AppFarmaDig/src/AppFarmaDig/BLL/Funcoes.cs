/*
 * Static helpers for the WinForms app: keystroke filters, CPF/CNPJ and e-mail checks, string
 * slicing and formatting, culture-bound conversions into SQL literals, a self-reversing character
 * rotation, JSON building and log files, plus the database steps of the order flow. GravaPedido
 * serializes an order through RetJson and stores it in PedOnLine once per number. RetornaProduto
 * maps order items to local Produto rows by cutting pipe-delimited results with PosVt.
 * RetornaIpDmaster finds the remote server, falling back to RecuperaIpRemoto (guarded by the
 * VerificaHost ping) and saving the result locally, and VerificaVersao relies on it; failures in
 * these steps go to CriaLog instead of being rethrown.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Net.NetworkInformation;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Data.SqlClient;
using AppFarmaDig.DTO;
using System.Linq;
using System.IO;
using IWshRuntimeLibrary;
using System.Runtime.InteropServices;
using System.Configuration;

namespace AppFarmaDig.BLL
{
    /// <summary>
    /// Every member is static and many are extension methods, so cpf.ValidaCpfCnpj() and
    /// ValidaCpfCnpj(cpf) reach the same code.
    /// </summary>
    public static class Funcoes
    {
        //******************************************************
        //RECURSOS (Funcoes/Procedures)********************

        #region Pausar Programa em milisegundos
        private static void Pause(double Intervalo) //Intervalo em Segundos
        {
            // Intervalo is in seconds: 1 becomes 1000 ms. DoEvents runs once before the sleep, so
            // queued UI messages are handled but the window is frozen for the rest of the pause.
            int vMilisegundo = Convert.ToInt32(Intervalo * 1000);
            Application.DoEvents();
            Thread.Sleep(vMilisegundo);
        }
        #endregion

        #region TrataChave
        //Tipo 0 = Numerico/ 1 = Float c/ Ponto / 2 = Nao Permite Caracteres Especiais
        public static char ValidaTxt(this char Key, byte Tipo)
        {
            // The key is kept, swapped or turned into '\0' to reject it; 8 is backspace. Any Tipo
            // other than 1 or 2, not only 0, falls to the digits-only rule.
            string txt = Convert.ToString(Key);
            switch (Tipo)
            {
                case 1: //Aceita Numericos, Backspace e Virgula
                    // A typed '.' comes back as ',', so decimals are always entered with a comma.
                    if (Key == '.') txt = ",";
                    else if (!char.IsDigit(Key) && Key != 8 && Key != ',') txt = "";
                    break;
                case 2: //Não Aceita Caracteres Especiais
                    // Only these five characters are refused; letters, digits and every other
                    // character pass unchanged.
                    string sCarEspecial = "|!'{}";
                    if (sCarEspecial.IndexOf(Key) >= 0) txt = "";
                    break;
                default: //Aceita Só Numericos e Backspace
                    if (!char.IsDigit(Key) && Key != 8) txt = "";
                    break;
            }
            // An empty txt marks a rejected key and is returned as '\0'.
            return txt == "" ? '\0' : Convert.ToChar(txt);
        }
        #endregion

        #region Validar CPF/CNPJ
        public static bool ValidaCpfCnpj(this string cnpjcpf)
        {
            // Dots, slashes and hyphens are stripped first, and the remaining length alone picks
            // the rule: 11 for CPF, 14 for CNPJ, anything else false. Spaces are not stripped
            // before this check, so a padded value has the wrong length and fails.
            string cpfcnpj = cnpjcpf.Replace(".", "").Replace("/", "").Replace("-", "");
            if (cpfcnpj.Length == 11)
            {
                #region  //Valida CPF
                // Each check digit uses mod 11 weighting: a remainder below 2 gives 0, otherwise
                // 11 minus the remainder. For 111444777 the weighted sum is 162, 162 % 11 = 8,
                // first digit 3; with that digit appended the second sum is 204, remainder 6,
                // second digit 5, so the value must end in "35".
                int[] multiplicador1 = new int[9] { 10, 9, 8, 7, 6, 5, 4, 3, 2 };
                int[] multiplicador2 = new int[10] { 11, 10, 9, 8, 7, 6, 5, 4, 3, 2 };
                cpfcnpj = cpfcnpj.Trim();
                cpfcnpj = cpfcnpj.Replace(".", "").Replace("-", "");
                if (cpfcnpj.Length != 11)
                    return false;
                string tempCpf = cpfcnpj.Substring(0, 9);
                int soma = 0;
                for (int i = 0; i < 9; i++)
                    soma += int.Parse(tempCpf[i].ToString()) * multiplicador1[i];
                int resto1 = soma % 11;
                if (resto1 < 2) resto1 = 0; else resto1 = 11 - resto1;
                string digito1 = resto1.ToString();
                tempCpf = tempCpf + digito1;
                soma = 0;
                for (int i = 0; i < 10; i++)
                    soma += int.Parse(tempCpf[i].ToString()) * multiplicador2[i];
                int resto2 = soma % 11;
                if (resto2 < 2) resto2 = 0; else resto2 = 11 - resto2;
                digito1 = digito1 + resto2;
                // digito1 now holds both computed digits as text, matched against the last two
                // characters.
                if (cpfcnpj.EndsWith(digito1) == true)
                    return true;
                else
                    return false;
                #endregion
            }

            if (cpfcnpj.Length == 14)
            {
                #region //Valida Cnpj
                // Same mod 11 scheme over 12 and then 13 digits, with the weights cycling 5 down
                // to 2 and then 9 down to 2 (starting at 6 for the second digit).
                int[] multiplicador1 = new int[12] { 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2 };
                int[] multiplicador2 = new int[13] { 6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2 };
                int soma, resto;
                string digito1, digito2;
                cpfcnpj = cpfcnpj.Trim();
                cpfcnpj = cpfcnpj.Replace(".", "").Replace("-", "").Replace("/", "");
                if (cpfcnpj.Length != 14) return false;
                string tempCnpj = cpfcnpj.Substring(0, 12);

                soma = 0;
                for (int i = 0; i < 12; i++)
                    soma += int.Parse(tempCnpj[i].ToString()) * multiplicador1[i];
                resto = soma % 11;
                if (resto < 2) resto = 0; else resto = 11 - resto;
                digito1 = resto.ToString();
                tempCnpj = tempCnpj + digito1;
                soma = 0;
                for (int i = 0; i < 13; i++)
                    soma += int.Parse(tempCnpj[i].ToString()) * multiplicador2[i];
                resto = soma % 11;
                if (resto < 2) resto = 0; else resto = 11 - resto;
                // The two digits are joined as a string and compared with the tail of the number.
                digito2 = digito1 + resto;
                return cpfcnpj.EndsWith(digito2);
                #endregion
            }
            else
                return false;
        }
        #endregion
        #region Validar Email
        public static bool ValidaEmail(this string eEmail)
        {
            Regex regex = new Regex(@"^[A-Za-z0-9](([_.-]?[a-zA-Z0-9]+)*)@([A-Za-z0-9]+)(([.-]?[a-zA-Z0-9]+)*)([.][A-Za-z]{2,4})$");
            return regex.Match(eEmail).Success;
        }
        #endregion


        public static bool Isdate(string data)
        {
            // Parses with the current culture, so day/month order follows the machine's regional
            // settings.
            return DateTime.TryParse(data, out _);
        }

        public static bool IsNumeric(Char key)
        {
            return Char.IsDigit(key);
        }

        #region Formatando Valor
        public static string FormataVr(this string strValor)//Formata 2 casas decimais
        {
            decimal vResult = 0;
            // Dots become commas before parsing, so under a comma-decimal culture such as pt-BR
            // "1234.5" reads as 1234,5 and {0:N} shows it as 1.234,50. Unparsable text leaves 0.
            decimal.TryParse(strValor.Replace(".", ","), out vResult);
            return string.Format("{0:N}", vResult);
        }
        #endregion

        #region Preenche N casas com Zeros
        public static string FormataNum(this int numero, int zeros)
        {
            string Texto = Convert.ToString(numero);
            // Pads only: (7, 3) gives "007", while a longer number such as (12345, 3) is returned
            // whole.
            return Texto.PadLeft(zeros, '0');//Esquerda Direita Sempre com N caracteres
        }
        #endregion

        #region Mid Ou Substring
        public static string Mid(this string texto, int inicio, int quant)
        {
            // inicio is 1-based. When quant runs past the end it is cut to the characters from
            // inicio onward: for "ABCDE", Mid(2, 10) gives Restante 3, quant 4, Substring(1, 4) =
            // "BCDE". An empty string returns "" before Substring runs.
            int Restante = texto.Length - inicio;
            if (quant > Restante) quant = Restante + 1;
            return texto != "" ? texto.Substring(inicio - 1, quant) : "";
        }
        #endregion

        #region Right 
        public static string Right(this string texto, int quant)
        {
            // quant counts characters from the end; a quant larger than the length makes Substring
            // throw.
            return texto.Substring(texto.Length - quant);
        }
        #endregion

        #region Remove Acentos
        public static string RemoveAcentos(this string texto)
        {
            // Ant and Pos pair up by index, so Pos needs a character at every index of Ant.
            // Accented letters map to plain ones and º/ª to o/a; the punctuation maps to '}', and
            // the final Replace deletes every '}', including any already in the text, so those
            // marks are removed rather than swapped.
            string Ant = "ÀÁÂÃÄÅÇÈÉÊËÌÍÎÏÒÓÔÕÖÙÚÛÜàáâãäåçèéêëìíîïòóôõöùúûüºª´'`,{|/<>°ºª&;";
            string Pos = "AAAAAACEEEEIIIIOOOOOUUUUaaaaaaceeeeiiiiooooouuuuoa}}}}}}}}}}}}}}";
            for (int I = 0; I < Ant.Length; I++)
            {
                texto = texto.Replace(Ant[I].ToString(), Pos[I].ToString());
            }
            return texto.Replace("}", "");
        }
        #endregion


        #region PosVet vet|vet|Vet Retorna a posicao de um vetor
        public static string PosVt(this string strDados, int Pos, char Sep = '|')//Retorna a posicao de um vetor
        {
            // Pos is 0-based: "a|b|c" with Pos 1 gives "b", and a Pos past the last field gives
            // "". Empty fields between separators are kept, so column positions stay aligned.
            string[] vetor = strDados.Split(Sep);
            if (vetor.Count() >= (Pos + 1)) return vetor[Pos];

            return "";
        }
        #endregion

        #region  Sql Converte Pontos e Virgulas
        //Sql Casas Decimais Virgula para Ponto
        public static string SqlVal(this string texto)
        {
            // Empty text becomes "0" so the SQL literal is never blank. With a comma present it is
            // swapped for a dot, e.g. "1,5" becomes "1.5"; text without a comma is returned as is.
            if (texto == "") texto = "0";
            if (texto.IndexOf(",") >= 0)
            {
                texto = string.Format("{0:000.00}", texto);
                texto = texto.Replace(",", "."); //Troca Virgula por Ponto
            }
            return texto;
        }

        //Sql Data
        public static string SqlData(this string strData)
        {
            DateTime Data;
            // On a parse failure Data stays DateTime.MinValue and is formatted as such. Length,
            // not content, picks the pattern: exactly 10 characters gives the date only, anything
            // else adds hours and minutes. The '/' in the pattern is the current culture's date
            // separator.
            System.DateTime.TryParse(strData, out Data);//converte em date

            if (strData.Length == 10)
            {
                return Data.ToString("yyyy/MM/dd");
            }
            else
            {
                return Data.ToString("yyyy/MM/dd HH:mm");
            }
        }
        #endregion

        public static string RecuperaIpRemoto(string Cnpj) //Recupera o Ip Publico do Cliente
        {
            // Credentials come from the UsuarioWeb and SenhaWeb app settings; when the ping below
            // fails, no query runs and "" is returned.
            OperacoesBD Banco = new OperacoesBD("www.rallalin.example", "Rallalin", ConfigurationManager.AppSettings["UsuarioWeb"], ConfigurationManager.AppSettings["SenhaWeb"]);

            string vRetornoHost = "";
            if (VerificaHost("www.rallalin.example"))
            {
                // After RetMask only digits remain, and the CNPJ goes into the SQL as an unquoted
                // number.
                Cnpj = Cnpj.Replace(".", "").Replace("/", "").Replace("-", "").RetMask();
                string Vsql = "SELECT Ip FROM IpClientes WHERE Cnpj = " + Cnpj;
                vRetornoHost = Banco.ExecutaSqlRet(Vsql);
            }
            return vRetornoHost;
        }

        public static bool VerificaHost(string vHost) //Verifica se tem acesso a Internet (Ping) para o Host Informado
        {
            bool vRet = false;
            Ping host;
            // Up to three pings, and an exception from Send counts as a failed try. After each
            // failed try, the third included, it waits 1 s, so an unreachable host costs at least
            // 3 s plus the ping timeouts.
            for (byte x = 1; x <= 3; x++)
            {
                host = new Ping();

                try
                {
                    PingReply reply = host.Send(vHost);
                    vRet = (reply.Status == IPStatus.Success);
                }
                catch { }
                host.Dispose();
                if (vRet) break; //Sai do Loop Assim que Pingar
                Pause(1); //Aguarda 1s para fazer novo Pin
            }
            host = null;

            return vRet;
        }

        public static string RetMask(this string texto)
        {
            string Opcao = "";
            // P runs 1-based because Mid is 1-based. A single character parses as a byte only when
            // it is a digit, so "12.345-6" becomes "123456".
            for (int P = 1; P <= texto.Length; P++)
            {
                byte Num = 0;
                Opcao += Byte.TryParse(Mid(texto, P, 1), out Num) ? Mid(texto, P, 1) : "";
            }
            return Opcao;
        }

        public static string UltDiaMes(int Mes, int Ano)
        {
            string Opcao = "";
            string sMes = Mes.ToString();
            // December is fixed at day 31. Other months parse the first day of the next month and
            // step back one day: Mes 4 parses "01/05/Ano" and returns 30/04/Ano. The parse uses
            // the current culture, so it relies on day-first order.
            if (Mes == 12)
            {
                Opcao = "31/" + sMes.PadLeft(2, '0') + "/" + Ano;
            }
            else
            {
                sMes = (Mes + 1).ToString();
                DateTime.TryParse("01/" + sMes.PadLeft(2, '0') + "/" + Ano, out DateTime Data1);
                Opcao = Data1.AddDays(-1).ToString("dd/MM/yyyy");
            }
            return Opcao;
        }

         internal static void GravaPedido(PedidosDTO pd)
        {
            OperacoesBD Banco = new OperacoesBD(Param.servidor, "MCDados", "Mcia", "SENHA_LOCAL");
            try
            {
                //Verificar se Pedido Existe

                int numPed = pd.numero;
                // An order number already stored with Integracao 'FDIGITAL' is skipped without
                // error, so receiving the same order twice inserts one row.
                string vSql = "SELECT COUNT(*) FROM PedOnLine WHERE NumPed = '" + numPed.ToString() + "' AND Integracao = 'FDIGITAL'";
                vSql = Banco.ExecutaSqlRet(vSql);

                if (int.Parse(vSql) > 0) return;

                // The whole order is stored as JSON; its single quotes are doubled below so the
                // text fits inside the SQL string literal.
                string _jsonPedido = RetJson(pd);
                // DateTime.Parse throws on an unreadable emissao, and that ends up in the log like
                // any other failure here.
                DateTime dtEmissaoPedido = DateTime.Parse(pd.emissao);

                // New rows start as 'Pendente' with Numvenda and Atendente 0; the date is written
                // in the sortable "s" form (yyyy-MM-ddTHH:mm:ss).
                vSql = "INSERT INTO PedOnLine (NumPed, Numvenda, Json, Data, Situacao, Atendente, Integracao) VALUES (" + numPed.ToString() + ",0,'" + _jsonPedido.Replace("'", "''") + "','" + dtEmissaoPedido.ToString("s") + "','Pendente',0,'FDIGITAL')";
                int resSql = Banco.ExecutaSql(vSql, '|');
                // A result of 0 is treated as a failed insert and raised so it reaches the log.
                if (resSql == 0)
                    throw new Exception("Erro ao Gravar Pedido: " + numPed.ToString());


            }
            catch (Exception ex)
            {
                // Errors are logged under "inclusaopedido" with a timestamped file name and not
                // rethrown, so the caller cannot tell a failed save from a skipped duplicate.
                CriaLog("inclusaopedido", ex.Message);
            }
        }

        private static ProdutoDTO[] RetornaProduto(PedidosDTO._itens[] itens)
        {
            OperacoesBD Banco = new OperacoesBD(Param.servidor, "MCDados", "Mcia", "SENHA_LOCAL");
            // One slot per item, in item order.
            ProdutoDTO[] p = new ProdutoDTO[itens.Length];

            try
            {
                for (int i = 0; i < itens.Length; i++)
                {
                    if (itens[i] != null)
                    {
                        string fdig = itens[i].id;
                        // Line total is price times sold quantity, e.g. price 10 and quant_vendida
                        // 3 give 30; both parse with the current culture, and a parse failure ends
                        // the loop through the catch below.
                        double total = (double.Parse(itens[i].price) * (int.Parse(itens[i].quant_vendida)));

                        // The column order of this SELECT fixes the PosVt indices below; adding or
                        // moving a column means renumbering 0 to 19.
                        string vsql_ret = "SELECT RTRIM(Cod_prod), Codbarras, Descricao, Unidade, Ncm, Cst, Cest, Cfop, Icms, Classe, Subclasse, Fabricante, RTRIM(Pcusto), RTRIM(Pvenda), RTRIM(Desconto), RTRIM(UsoCont), RTRIM(Qt_tot_un), RTRIM(Lista), RTRIM(FatorImpostoF), RTRIM(FatorImpostoE) FROM Produto WHERE CodFDig = '" + fdig.Replace("'", "''") + "'" ;

                    string reader = Banco.RetornaReader(vsql_ret);
                    // The result is handled as one pipe-delimited row; "" means no product has
                    // this CodFDig.
                    if (reader != "")
                    {
                        p[i] = new ProdutoDTO();
                        p[i].codigo = PosVt(reader, 0, '|');
                        p[i].codbarras = PosVt(reader, 1, '|');
                        p[i].descricao = PosVt(reader, 2, '|');
                        p[i].unidade = PosVt(reader, 3, '|');
                        p[i].ncm = PosVt(reader, 4, '|');
                        p[i].cst = PosVt(reader, 5, '|');
                        p[i].cest = PosVt(reader, 6, '|');
                        p[i].cfop = PosVt(reader, 7, '|');
                        p[i].icms = PosVt(reader, 8, '|');
                        p[i].classe = PosVt(reader, 9, '|');
                        p[i].subclasse = PosVt(reader, 10, '|');
                        p[i].fabricante = PosVt(reader, 11, '|');
                        p[i].custo = PosVt(reader, 12, '|');
                        p[i].preco = PosVt(reader, 13, '|');
                        p[i].desconto = PosVt(reader, 14, '|');
                        p[i].uso_continuo = PosVt(reader, 15, '|');
                        p[i].qtunidades = PosVt(reader, 16, '|');
                        p[i].lista = PosVt(reader, 17, '|');
                        p[i].fatorimpostof = PosVt(reader, 18, '|');
                        p[i].fatorimpostoe = PosVt(reader, 19, '|');
                        p[i].quantidade = itens[i].quant_vendida;
                        // A daily quantity of 0 or less is replaced by "1".
                        p[i].qtdiaria = int.Parse(itens[i].quant_diaria) > 0? itens[i].quant_diaria : "1";
                        p[i].total = total.ToString();
                    }
                    else
                    {
                        // An unknown code discards every product mapped so far: the method returns
                        // null after the error is logged.
                        p = null;
                        throw new Exception("CodFDig Não Localizado no Cadastro: " + fdig);
                    }
                }
                    else
                    {
                        // A null item ends the loop, leaving the remaining slots null even if
                        // later items exist.
                        break;
                    }
                }

            }
            catch (Exception ex)
            {
                // Other failures are logged and the partly filled array is returned, so callers
                // must check both for a null array and for null entries.
                CriaLog("retornaproduto", ex.Message);
            }
            
            return p;
        }

        public static bool ValidaPeriodo(string d1, string d2)
        {
            DateTime Data1;
            // Each failed check shows its own message box and returns at once, so only the first
            // problem is reported.
            if (!System.DateTime.TryParse(d1, out Data1))//Valida a Data
            {
                MessageBox.Show("A Data Inicial Informada Não é Válida", "DMaster", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                return false;
            }

            DateTime Data2;
            if (!System.DateTime.TryParse(d2, out Data2))//Valida a Data
            {
                MessageBox.Show("A Data Final Informada Não é Válida", "DMaster", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                return false;
            }

            // Equal dates pass; only a start after the end is rejected.
            if (Data1 > Data2)
            {
                MessageBox.Show("A Data Final Deve Ser Maior Que a Inicial", "DMaster", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                return false;
            }
            return true;

        }

        /// <summary>
        /// Position-based rotation that undoes itself when run on its own output. A character below
        /// 128 at 1-based position P becomes A + 128 + P; when that exceeds 255, a Chr(5) marker is
        /// written and A + 128 is used. A character from 128 to 255 goes back as A - 128 after a
        /// marker, otherwise A - 128 - Cont128. Example: "A" (65) at P 1 becomes 194, and 194 as
        /// the first high character returns to 194 - 128 - 1 = 65.
        /// </summary>
        public static string Encripta(string Texto)
        {
            // Empty text returns at once, since Mid and Asc below need at least one character.
            if (Texto == "") return "";
            string Novo = "";
            bool Ant = false;
            int Rotacao = 0;
            int Cont128 = 0;
            int A = Asc(Mid(Texto, 1, 1)); //Recupera o 1o. Byte
            // Accents are removed only when the first character is below 128, so rotated output,
            // whose characters are 128 or higher, is not altered by RemoveAcentos.
            if (A < 128) Texto = RemoveAcentos(Texto); //Retira Acentos
            for (int P = 1; P <= Texto.Length; P++)
            {
                // A Chr(5) in the input is never copied; it only flags that the next high
                // character was shifted without P.
                if (Asc(Mid(Texto, P, 1)) == 5) //Sinaliza Que Esta Ajustando Numero Maior Que 255
                {
                    Ant = true;
                }
                else
                {
                    A = Asc(Mid(Texto, P, 1));
                    if (A >= 0 && A <= 127)
                    {
                        // Marker case: 'x' (120) at P 10 gives 258, so Chr(5) and then Chr(248)
                        // are written; decoding sees the marker and returns 248 - 128 = 120.
                        Rotacao = A + 128 + P;
                        if (Rotacao > 255)
                        {
                            Rotacao = A + 128;
                            Novo += Chr(5); //Sinaliza Que Esta Ajustando Numero Maior Que 255
                        }

                        Novo += Chr(Rotacao);
                    }
                    else if (A >= 128 && A <= 255)
                    {
                        // Cont128 counts every high character, marked or not, and markers are not
                        // counted, so when decoding it equals the original position P of each
                        // character.
                        Cont128++;
                        if (Ant)
                        {
                            Novo += Chr(A - 128);
                            Ant = false;
                        }
                        else
                        {
                            Novo += Chr(A - 128 - Cont128);
                        }
                    }
                }
            }
            return Novo;
        }

        public static char Chr(int codigo) { return (char)codigo; }

        public static int Asc(string caracter)
        {
            // Convert.ToChar needs a string of exactly one character; the char is widened to its
            // UTF-16 code.
            return Convert.ToChar(caracter);
        }

        public static string MaiuscMinusc(this string texto)
        {
            // Splitting on single spaces keeps empty words for repeated spaces, and every word
            // gets a trailing space, so "joao SILVA" becomes "Joao Silva " with a space at the
            // end.
            string[] txtSplit = texto.Split(' ');
            string novoTexto = "";
            for (int I = 0; I < (txtSplit.Count()); I++)
            {
                string txt1 = txtSplit[I].Mid(1, 1).ToUpper();
                // Mid clamps the length, so this is the rest of the word; for a one-letter word it
                // is "".
                string txt2 = txtSplit[I].Mid(2, txtSplit[I].Length - 1).ToLower();
                novoTexto += txt1 + txt2 + " ";
            }
            return novoTexto;
        }

        public static string DataTable_JSON_StringBuilder(DataTable tabela)
        {
            StringBuilder JSONString = new StringBuilder();
            // An empty table gives "", not "[]". Every value goes through ToString and is written
            // as a JSON string, so numbers and dates are quoted and DBNull becomes "". Column
            // names are written without escaping.
            if (tabela.Rows.Count > 0)
            {
                JSONString.Append("[");
                for (int i = 0; i < tabela.Rows.Count; i++)
                {
                    JSONString.Append("{");
                    for (int j = 0; j < tabela.Columns.Count; j++)
                    {
                        // The comma goes after every column but the last, and after every row but
                        // the last, so the output has no trailing commas.
                        if (j < tabela.Columns.Count - 1)
                        {
                            JSONString.Append("\"" + tabela.Columns[j].ColumnName + "\":" + Newtonsoft.Json.JsonConvert.ToString(tabela.Rows[i][j].ToString()) + ",");
                        }
                        else if (j == tabela.Columns.Count - 1)
                        {
                            JSONString.Append("\"" + tabela.Columns[j].ColumnName + "\":" + Newtonsoft.Json.JsonConvert.ToString(tabela.Rows[i][j].ToString()));
                        }
                    }
                    if (i == tabela.Rows.Count - 1)
                    {
                        JSONString.Append("}");
                    }
                    else
                    {
                        JSONString.Append("},");
                    }
                }
                JSONString.Append("]");
            }
            return JSONString.ToString();
        }

        #region Verificar e Criar Diretorios Necessario
        public static void CriaLog(string evento, string mens)//Guarda em Arquivo o Evento de Erro
        {
            // Logs go to a LogFDig folder beside the executable, created on first use and followed
            // by a 1 s pause.
            if (!Directory.Exists(Application.StartupPath + @"\LogFDig"))
            {
                Directory.CreateDirectory(Application.StartupPath + @"\LogFDig");
                Funcoes.Pause(1);
            }

            // hh is the 12-hour clock, so each event gets a new file each second, and writes
            // within the same second append to one file. "inclusao" and "atualizacao" drop the
            // timestamp and keep appending to a single file, e.g. inclusao_.log; the event text is
            // used as-is in the file name.
            string dataHora = DateTime.Now.ToString("ddMMyyhhmmss");
            if (evento == "inclusao" || evento == "atualizacao") dataHora = "";

            using (StreamWriter w = new StreamWriter(Application.StartupPath + @"\LogFDig\" + evento + "_" + dataHora + ".log", true))
                { w.WriteLine(mens); }
        }
        #endregion

        public static string VerificaVersao(string versaoApp)
        {
            string Versao = "";
            try
            {
                // An empty host skips the query; any exception is logged and also yields "", so ""
                // covers both no server and a failed read.
                string iPDmaster = RetornaIpDmaster();
                if (iPDmaster != "")
                {
                    OperacoesBD Banco = new OperacoesBD(iPDmaster, "Rallalin", ConfigurationManager.AppSettings["UsuarioRemoto"], ConfigurationManager.AppSettings["SenhaRemota"]);

                    string vSql = "SELECT VersaoFarmaDig FROM Parametros";
                    Versao = Banco.ExecutaSqlRet(vSql);
                }
            }
            catch (Exception ex)
            {
                CriaLog("Erro ao Verificar Versão", ex.Message);
                Versao = "";
            }
            return Versao;
        }

        public static void DecodeBase64ATZ(string base64String, string path)
        {
            // Invalid Base64 throws before the file is opened; FileMode.Create replaces any
            // existing file at path.
            byte[] content = Convert.FromBase64String(base64String);
            FileStream fs = new FileStream(path, FileMode.Create);

            fs.Write(content, 0, content.Length);
            fs.Close();

        }

        public static string RetornaIpDmaster() //Retorna o Ip Dedicado do Dmaster do Cliente
        {
           
            // First try: the host stored in the local HostMicro parameter.
            OperacoesBD Banco = new OperacoesBD(Param.servidor, "MCDados", "Mcia", "SENHA_LOCAL");
            string vSql = "SELECT HostMicro FROM Parametros";
            string Host = Banco.ExecutaSqlRet(vSql);
            Banco = new OperacoesBD(Host, "Rallalin", ConfigurationManager.AppSettings["UsuarioRemoto"], ConfigurationManager.AppSettings["SenhaRemota"]);

            // VerificaBdRemoto takes the host to test as its argument, and the same Banco object
            // is reused for the second check below.
            bool BdEncontrado = Banco.VerificaBdRemoto(Host); //Passa o IP do Site para Verificar BD

            //Se não Encontrar BD Local Procurar Pelo Ip Publico
            if (!BdEncontrado)
            {
                Host = RecuperaIpRemoto(new OperacoesBD(Param.servidor, "MCDados", "Mcia", "SENHA_LOCAL").ExecutaSqlRet("SELECT Cnpj FROM Empresa")); //Recupera o Ip Publico do Cliente pelo Cnpj da Empresa
                // A reply without a comma gets ",1666" appended in host,port form; a reply that
                // already has a port is kept.
                if (Host.IndexOf(',') < 0) Host = Host + ",1666";

                BdEncontrado = Banco.VerificaBdRemoto(Host);

                //Atualiza Parametro Local Para Endereço Remoto
                if (BdEncontrado)
                {
                    // A working fallback host is written back to HostMicro, so the next call finds
                    // it in the first check.
                    Banco = new OperacoesBD(Param.servidor, "MCDados", "Mcia", "SENHA_LOCAL");
                    vSql = "UPDATE Parametros SET HostMicro = '" + Host.Replace("'", "''") + "'";
                    Banco.ExecutaSql(vSql, '|');
                    //Aguarda 1s Apos Atualizar Parametro no Mcia e Passar ao Window Fazer Login no AppFarma
                    Pause(1);
                }
                else
                    Host = "";
            }

            // The host that answered, or "" when neither the stored host nor the looked-up one
            // did.
            return Host; //Se Encontrar o Host retorna Host Atualiza Param Locial com Host Remoto caso for necessario

        }

        /// <summary>
        /// Both helpers hand the work to JsonSerialize; RetJson produces the text that GravaPedido
        /// stores in PedOnLine.
        /// </summary>
        public static T RetObj<T>(string json)
        {
            return new JsonSerialize().ConverteJSonParaObject<T>(json);
        }

        public static string RetJson(PedidosDTO objPed)
        {
            return new JsonSerialize().ConverteObjectParaJSon<PedidosDTO>(objPed);
        }

        public static void CriaAtalho()
        {
            object folderDesk = "Desktop";
            object folderStar = "Startup";

            WshShell wsh = new WshShell();

            // Both paths share one file name, so the Startup entry is a copy of the Desktop
            // shortcut.
            var desktop = (string)wsh.SpecialFolders.Item(ref folderDesk) + "\\AppFarmacia Digital.lnk";
            var start = (string)wsh.SpecialFolders.Item(ref folderStar) + "\\AppFarmacia Digital.lnk";

            // Everything runs only when the Desktop shortcut is missing; if it exists, the Startup
            // copy is neither checked nor recreated.
            if (!System.IO.File.Exists(desktop))
            {
                IWshShortcut sc = (IWshShortcut)wsh.CreateShortcut(desktop);
                sc.Description = "Atalho AppFarmaDig";
                sc.Hotkey = "";
                sc.TargetPath = @"C:\AppFarmaDig\AppFarmadig.exe";
                sc.Save();

                // Copy overwrites any existing Startup shortcut.
                System.IO.File.Copy(desktop, start, true); //Duplica para a Pasta Startup
            }
        }
    }
}
