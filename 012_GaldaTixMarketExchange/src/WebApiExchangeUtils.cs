/*
 * Imports ABCP web-service data into per-session temporary tables and then runs a stored procedure
 * that creates documents from them. Import builds credentials and a one-day range, and ABCPImport
 * queues the orders, managers and users GET requests on one WebRequestQueue. Each callback parses
 * its JSON array and writes rows with hand-built INSERT…SELECT text, with values escaped by
 * SqlText. The orders callback stores the partner id list in the shared variables dictionary under
 * "users", and the users and managers templates name that variable. The users callback queues one
 * garage request per user while the queue runs.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;
using System.Net;
using System.Text;

using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.MarketExchange;
using GaldaTix.Utils.Net;

using Newtonsoft.Json.Linq;

namespace GaldaTix.MarketExchange {
	public static class WebApiExchangeUtils {
		/// <summary>
		/// Cloned so that setting the decimal separators to "." in ABCPImport leaves the current
		/// culture alone. Doubles then print as 12.5 rather than 12,5, which SQL accepts as a
		/// numeric literal.
		/// </summary>
		static NumberFormatInfo abcpNumFmt = (NumberFormatInfo)NumberFormatInfo.CurrentInfo.Clone();

		static WebApiCredentials GetCredentials( MarketExchangeSchema exchangeSchema ) {
			WebApiCredentials credentials = new WebApiCredentials { Host = exchangeSchema.WebServiceUrl, User = exchangeSchema.WebServiceLogin, Password = CryptUtils.DecryptString( exchangeSchema.WebServicePassword ) };
			if( credentials.Host.EndsWith( "/" ) ) credentials.Host = credentials.Host.Remove( credentials.Host.Length - 1 );
			return credentials;
		}

		public static void Import( SqlConnection sqlCnn, int spid, MarketExchangeSchema exchangeSchema, MarketImportSchema importSchema, DebugLog debugLog ) {
			WebApiCredentials credentials = GetCredentials( exchangeSchema );

			// Begin and end are both the current moment, so the orders request asks for everything
			// updated today, from 00:00:00 to 23:59:59.
			DateTime initDateTime = DateTime.Now;
			DateTime beginDateTime = initDateTime;
			DateTime endDateTime = initDateTime;

			// Only the ABCP import group is handled; any other group returns without any request
			// or database work.
			if( importSchema.ImportGroup == MarketSchemaGroup.ABCP ) {
				ABCPImport( sqlCnn, spid, credentials, beginDateTime, endDateTime, importSchema, debugLog );
			}
		}

		static void ABCPImport( SqlConnection sqlCnn, int spid, WebApiCredentials credentials, DateTime beginDateTime, DateTime endDateTime, MarketImportSchema importSchema, DebugLog debugLog ) {
			abcpNumFmt.NumberDecimalSeparator = ".";
			abcpNumFmt.CurrencyDecimalSeparator = ".";

			// The temporary tables for this spid must exist before any callback inserts into them.
			sqlCnn.ExecuteNonQueryFmt( "exec Импорт_Создание_Ех_таблиц {0},'Импорт документов из веб-сервиса'", spid );

			WebRequestQueue queue = new WebRequestQueue( false, debugLog );

			// Orders is queued first because its callback sets the "users" variable that the
			// managers and users templates name.
			queue.AddRequest( ABCPGetOrders( sqlCnn, spid, credentials, beginDateTime, endDateTime, debugLog ) );
			queue.AddRequest( ABCPGetManagers( sqlCnn, spid, credentials, debugLog ) );
			// The queue itself is passed in so the users callback can append a garage request per
			// user while the queue is executing.
			queue.AddRequest( ABCPGetUsers( sqlCnn, spid, credentials, queue, debugLog ) );

			queue.ExecuteQueue();

			// Marks every imported document row before the stored procedure builds documents from
			// the temporary tables.
			sqlCnn.ExecuteNonQueryFmt( "UPDATE [##exДокументы_{0}] SET [_Отметка]=1", spid );

			// The procedure reports its outcome in this 300-character output parameter, which is
			// written to the debug log.
			SqlParameter messageParameter = DbUtils.NewOutputStringSqlParameter( 300, "@Сообщение" );
			sqlCnn.ExecuteNonQuerySp( "Импорт_из_Веб_сервиса_Создание_документов", new SqlParameter( "@spid", spid ),
			                                        new SqlParameter( "@Код_типа", importSchema.TypeId ), new SqlParameter( "@Код_схемы_импорта", importSchema.Id ), messageParameter );

			debugLog.Print( messageParameter );
		}

		//Гет закази ABCP
		static Request ABCPGetOrders( SqlConnection sqlCnn, int spid, WebApiCredentials credentials, DateTime beginDateTime, DateTime endDateTime, DebugLog debugLog ) {
			Request request = new Request();
			// The login and decrypted password travel in the query string. With one date on both
			// ends, e.g. 2024-03-05, the range is that whole day.
			request.UriTemplate = new StringTemplate { Template = string.Format( "{0}/cp/orders?userlogin={1}&userpsw={2}&dateUpdatedStart={3} 00:00:00&dateUpdatedEnd={4} 23:59:59",
					credentials.Host, credentials.User, credentials.Password, beginDateTime.ToString( "yyyy-MM-dd" ), endDateTime.ToString( "yyyy-MM-dd" ) ) };
			request.Method = RequestMethod.GET;

			// The closure captures the connection and spid so the callback writes into this
			// session's tables.
			request.Callback = delegate ( HttpWebResponse response, Dictionary<string, object> vars ) {
				ABCPGetOrders_ProcessResponse( sqlCnn, spid, response, vars, debugLog );
			};

			return request;
		}

		static void ABCPGetOrders_ProcessResponse( SqlConnection sqlCnn, int spid, HttpWebResponse response, Dictionary<string, object> variables, DebugLog debugLog ) {
			// The body is read before the status check so that an error body can still be parsed
			// and logged.
			string responseString = RequestUtils.ReadResponseAsString( response );

			if( response.StatusCode != HttpStatusCode.OK ) {
				debugLog.Print( "Ошибка отправки запроса [{0}] {1}", response.StatusCode, response.StatusDescription );
				// Only 4xx and 5xx bodies are parsed as error objects; other non-OK statuses are
				// just logged.
				if( (int)response.StatusCode >= 400 ) ABCPReadResponseError( responseString, debugLog );
				return;
			}

			// A successful reply is a JSON array, so a body starting with an object brace is
			// treated as an error report.
			if( responseString.StartsWith( "{" ) ) {    /// error 
				ABCPReadResponseError( responseString, debugLog ); return;
			}

			// JObject.Parse needs an object, so the array is wrapped under a "results" property
			// and read back from there.
			var json = JObject.Parse( "{results:" + responseString + "}" );
			var tempDocs = json["results"];
			var importDocs = ABCPDocument.ReadFromJToken( tempDocs );

			// Collects one "&customersIds[]=<id>" fragment per document, which becomes the "users"
			// variable for the later requests.
			StringBuilder users = new StringBuilder( "" );

			// Table names carry the spid, so concurrent sessions write into separate temporary
			// tables.
			StringBuilder insertDocQueryText = new StringBuilder( "INSERT INTO [##exДокументы_" + spid + "] ([Код документа],[Код партнера],[Сумма],[Дата],[Дата создания записи],[Примечание к документу],[Код склада])" );

			StringBuilder insertProductQueryText = new StringBuilder( "INSERT INTO [##Товарооборот_для_импорта_" + spid + "] ([Родительский код],[Код документа],[Бренд],[Артикул],[Краткое наименование товара],[Наименование товара партнера],[Количество],[Цена шт],[Цена партнера],[Примечание товара],[Поставщик в заказе клиента],[Адрес_сайта_партнера],[Срок гарантии поставщика])" );

			// The flags stay true when nothing was appended, which decides below whether each
			// INSERT runs at all.
			bool isFirstDoc = true;
			bool isFirstProd = true;
			foreach( ABCPDocument doc in importDocs ) {
				// All rows go into one INSERT…SELECT joined by UNION, which also collapses rows
				// that are identical in every column.
				if( !isFirstDoc ) insertDocQueryText.Append( "UNION " );
				else isFirstDoc = false;
				// Dates use yyyyMMdd, which SQL Server reads the same under any language setting.
				// The store code is looked up by replication code and becomes 0 when no row
				// matches.
				string docQueryStr = string.Format( abcpNumFmt, "SELECT {0},  {1} ,  {2} , '{3}', '{4}', '{5}', IsNull((SELECT Склады.[Код склада] FROM Склады WHERE Склады.[Репликационный код склада] = {6}), 0) ",
				                                    doc.Id, doc.PartnerId, doc.Sum, doc.Date.ToString("yyyyMMdd"), doc.DateUpdated.ToString("yyyyMMdd HH:mm:ss"), SqlText( doc.Comment ), doc.StoreExternalId );
				insertDocQueryText.AppendLine( docQueryStr );

				foreach( ABCPProduct product in doc.Products ) {
					if( !isFirstProd ) insertProductQueryText.Append( "UNION " );
					else isFirstProd = false;
					// The description ({4}) fills three columns. The supplier code is found by the
					// partner's internal code, or 0 when there is none.
					string prodQueryStr = string.Format( abcpNumFmt, "SELECT {0} ,  {1}, '{2}', '{3}', '{4}', '{4}',  {5},  {6},  {7}, '{4}', IsNull((SELECT Партнеры.[Код партнера] FROM Партнеры WHERE Партнеры.[Внутренний код партнера] = {8}), 0), '{9}', {10}",
					                                     product.Id, doc.Id, SqlText( product.Brand ), SqlText( product.Number ), SqlText( product.Description ), product.Quantity, product.PriceOut, product.PriceIn, product.DistributorExternalId, SqlText( product.DistributorWebSite ), product.WarrantyPeriod );
					insertProductQueryText.Append( prodQueryStr );
				}

				// One fragment is appended per document, so a partner with two orders appears
				// twice. Partners 5 and 7 give "&customersIds[]=5&customersIds[]=7".
				users.Append( string.Format( ( "&customersIds[]=" + doc.PartnerId ) ) );
			}

			// Documents and their positions are written in one transaction, so a failure in either
			// leaves neither in the tables.
			using( SqlTransaction transaction = sqlCnn.BeginTransaction( "ABCPInsertDocs" ) ) {
				try {
					// Без заказов или без товаров в них INSERT остался бы без SELECT: такой запрос не выполняется
					if( !isFirstDoc ) sqlCnn.ExecuteNonQuery( transaction, insertDocQueryText.ToString() );
				} catch( Exception e ) {
					// On failure the query text is logged and the method returns before setting
					// the shared variables.
					transaction.Rollback();
					debugLog.Print( "Ошибка записи документов ABCP: {0}", e );
					debugLog.Print( "Текст запроса :{0}", insertDocQueryText.ToString() );
					return;
				}

				try {
					if( !isFirstProd ) sqlCnn.ExecuteNonQuery( transaction, insertProductQueryText.ToString() );
					// Commit happens only after the positions insert, so it also covers the
					// document rows written above.
					transaction.Commit();
				} catch( Exception e ) {
					transaction.Rollback();
					debugLog.Print( "Ошибка записи товарооборота ABCP: {0}", e );
					debugLog.Print( "Текст запроса :{0}", insertProductQueryText.ToString() );

					return;
				}
			}

			// These entries are shared with later requests in the queue; "users" fills the
			// customer list of the users and managers URLs.
			variables["documents"] = importDocs;
			variables["users"] = users;
		}

		static Request ABCPGetUsers( SqlConnection sqlCnn, int spid, WebApiCredentials credentials, WebRequestQueue queue, DebugLog debugLog ) {
			Request request = new Request();
			// "{0}" is passed as a format argument so it stays in the template as the slot for the
			// "users" variable. For example, "…&userpsw=p{0}" with "&customersIds[]=5" gives
			// "…&userpsw=p&customersIds[]=5".
			request.UriTemplate = new StringTemplate { Template = string.Format( "{0}/cp/users?userlogin={1}&userpsw={2}{3}", credentials.Host, credentials.User, credentials.Password, "{0}" ), VariableNames = new string[] { "users" } };

			request.Method = RequestMethod.GET;

			request.Callback = delegate ( HttpWebResponse response, Dictionary<string, object> vars ) {
				ABCPGetUsers_ProcessResponse( sqlCnn, spid, response, vars, credentials, queue, debugLog );
			};

			return request;
		}

		static void ABCPGetUsers_ProcessResponse( SqlConnection sqlCnn, int spid, HttpWebResponse response, Dictionary<string, object> variables, WebApiCredentials credentials, WebRequestQueue queue, DebugLog debugLog ) {
			string responseString = RequestUtils.ReadResponseAsString( response );

			// Status and error-body handling follow the same rules as the orders callback.
			if( response.StatusCode != HttpStatusCode.OK ) {
				debugLog.Print( "Ошибка отправки запроса [{0}] {1}", response.StatusCode, response.StatusDescription );
				if( (int)response.StatusCode >= 400 ) ABCPReadResponseError( responseString, debugLog );
				return;
			}

			if( responseString.StartsWith( "{" ) ) {    /// error 
				ABCPReadResponseError( responseString, debugLog ); return;
			}

			var json = JObject.Parse( "{results:" + responseString + "}" );
			var tempUsers = json["results"];

			foreach( JToken user in tempUsers ) {
				// Users with an empty userId are skipped. A missing userId key would make ToString
				// throw instead.
				if( String.IsNullOrEmpty( user["userId"].ToString() ) ) continue;
				// The garage request joins the running queue, so cars are fetched after the
				// current requests.
				queue.AddRequest( ABCPGetGarage( sqlCnn, spid, credentials, user["userId"].ToString(), debugLog ) );

				string personsQuery = string.Format( "INSERT INTO [##exФизические_лица_{0}] ([Код физического лица],[Временный код],[Код склада],[Адрес электронной почты],[ФИО],[Имя],[Фамилия],[Отчество],[Номер паспорта],[Кем выдан паспорт],[Мобильный_телефон],[Примечание])", spid );

				// The ?? defaults cover absent keys, with 0 for codes and "" for text. The full
				// name is surname, name and second name trimmed together. The first Offices entry
				// goes into the passport-number column, and a fixed text goes into the issuer
				// column.
				personsQuery = personsQuery + string.Format( "SELECT '{0}',  '{1}' , IsNull((SELECT Склады.[Код склада] FROM Склады WHERE Склады.[Репликационный код склада] = '{2}'), 0) , '{3}', Trim('{4} {5} {6}'), '{5}', '{4}', '{6}', '{7}','Репликационный код склада', '{8}', '{9}'",
				                                              SqlText( user["userId"] ),
				                                              SqlText( user["userCode"] ?? (JToken)0 ),
				                                              SqlText( user["deliveryOfficeId"] ?? (JToken)0 ),
				                                              SqlText( user["email"] ?? (JToken)"" ),
				                                              SqlText( user["surname"] ?? (JToken)"" ),
				                                              SqlText( user["name"] ?? (JToken)"" ),
				                                              SqlText( user["secondName"] ?? (JToken)"" ),
				                                              SqlText( user["Offices"] != null && user["Offices"].HasValues ? user["Offices"][0] : (JToken)"" ),
				                                              SqlText( user["mobile"] ?? (JToken)"" ),
				                                              SqlText( user["comment"] ?? (JToken)"" ) );

				// Each row is inserted on its own, outside any transaction. A failure is logged,
				// and the loop goes on with the next table and the next user.
				try {
					if( sqlCnn.ExecuteNonQuery( personsQuery ) < 0 ) {
						debugLog.Print( "ABCPGetUsers_ProcessResponse Физические_лица [{0}]. Ошибка при записи в таблицу.", user["userId"] );
					}
				} catch( Exception e ) {
					debugLog.PrintException( e, "ABCPGetUsers_ProcessResponse Физические_лица [{0}]", user["userId"] );
				}

				// A partner row is written only when at least one organization field is non-empty,
				// keyed by userId in [_НашКод] with partner code 0.
				if( !String.IsNullOrEmpty( user["organizationName"].ToString() ) ||
				    !String.IsNullOrEmpty( user["organizationOfficialAddress"].ToString() ) ||
				        !String.IsNullOrEmpty( user["inn"].ToString() ) ||
				        !String.IsNullOrEmpty( user["kpp"].ToString() ) ||
				        !String.IsNullOrEmpty( user["organizationForm"].ToString() ) ) {
					string partnerQuery = string.Format( "INSERT INTO [##exПартнеры_{0}] ([_НашКод],[Код партнера],[Наименование партнера],[Адрес],[ИНН],[КПП партнера],[Тип точки])", spid );

					partnerQuery = partnerQuery + string.Format( "SELECT '{0}' , 0,'{1}','{2}','{3}','{4}','{5}'",
					                                             SqlText( user["userId"] ),
					                                             SqlText( user["organizationName"] ?? (JToken)"" ),
					                                             SqlText( user["organizationOfficialAddress"] ?? (JToken)"" ),
					                                             SqlText( user["inn"] ?? (JToken)"" ),
					                                             SqlText( user["kpp"] ?? (JToken)"" ),
					                                             SqlText( user["organizationForm"] ?? (JToken)"" ) );

					try {
						if( sqlCnn.ExecuteNonQuery( partnerQuery ) < 0 ) {
							debugLog.Print( "ABCPGetUsers_ProcessResponse Партнеры [{0}]. Ошибка при записи в таблицу.", user["userId"] );
						}
					} catch( Exception e ) {
						debugLog.PrintException( e, "ABCPGetUsers_ProcessResponse Партнеры [{0}]", user["userId"] );
					}
				}

				// A bank-account row is written only for users with an organization account.
				if( !String.IsNullOrEmpty( user["organizationAccount"].ToString() ) ) {
					string bankAccountQuery = string.Format( "INSERT INTO [##exРасчетные счета_{0}] ([_НашКод],[Код расчетного счета],[Р/С])", spid );
					bankAccountQuery = bankAccountQuery + string.Format( "SELECT '{0}' , 0,'{1}'",
					                                                     SqlText( user["userId"] ),
					                                                     SqlText( user["organizationAccount"] ?? (JToken)"" ) );
					try {
						if( sqlCnn.ExecuteNonQuery( bankAccountQuery ) < 0 ) {
							debugLog.Print( "ABCPGetUsers_ProcessResponse Расчетные счета [{0}]. Ошибка при записи в таблицу.", user["userId"] );
						}
					} catch( Exception e ) {
						debugLog.PrintException( e, "ABCPGetUsers_ProcessResponse Расчетные счета [{0}]", user["userId"] );
					}
				}

				// A bank row is written when any of the bank name, correspondent account or BIK is
				// present.
				if( !String.IsNullOrEmpty( user["bankName"].ToString() ) ||
				    !String.IsNullOrEmpty( user["correspondentAccount"].ToString() ) ||
				        !String.IsNullOrEmpty( user["bik"].ToString() ) ) {
					string banksQuery = string.Format( "INSERT INTO [##exБанки_{0}] ([_НашКод],[Код банка],[Наименование банка], [К/С], [БИК])", spid );
					banksQuery = banksQuery + string.Format( "SELECT '{0}' , 0,'{1}','{2}','{3}'",
					                                         SqlText( user["userId"] ),
					                                         SqlText( user["bankName"] ?? (JToken)"" ),
					                                         SqlText( user["correspondentAccount"] ?? (JToken)"" ),
					                                         SqlText( user["bik"] ?? (JToken)"" ) );
					try {
						if( sqlCnn.ExecuteNonQuery( banksQuery ) < 0 ) {
							debugLog.Print( "ABCPGetUsers_ProcessResponse Банки [{0}]. Ошибка при записи в таблицу.", user["userId"] );
						}
					} catch( Exception e ) {
						debugLog.PrintException( e, "ABCPGetUsers_ProcessResponse Банки [{0}]", user["userId"] );
					}
				}
			}
		}

		static Request ABCPGetManagers( SqlConnection sqlCnn, int spid, WebApiCredentials credentials, DebugLog debugLog ) {
			Request request = new Request();
			// Uses the same "{0}" slot for the "users" variable as the users request.
			request.UriTemplate = new StringTemplate { Template = string.Format( "{0}/cp/managers?userlogin={1}&userpsw={2}{3}", credentials.Host, credentials.User, credentials.Password, "{0}" ), VariableNames = new string[] { "users" } };

			request.Method = RequestMethod.GET;

			request.Callback = delegate ( HttpWebResponse response, Dictionary<string, object> vars ) {
				ABCPGetManagers_ProcessResponse( sqlCnn, spid, response, vars, debugLog );
			};

			return request;
		}

		static void ABCPGetManagers_ProcessResponse( SqlConnection sqlCnn, int spid, HttpWebResponse response, Dictionary<string, object> variables, DebugLog debugLog ) {
			string responseString = RequestUtils.ReadResponseAsString( response );

			if( response.StatusCode != HttpStatusCode.OK ) {
				debugLog.Print( "Ошибка отправки запроса [{0}] {1}", response.StatusCode, response.StatusDescription );
				if( (int)response.StatusCode >= 400 ) ABCPReadResponseError( responseString, debugLog );
				return;
			}

			if( responseString.StartsWith( "{" ) ) {    /// error
				ABCPReadResponseError( responseString, debugLog ); return;
			}

			var json = JObject.Parse( "{results:" + responseString + "}" );

			var tempUsers = json["results"];

			foreach( JToken user in tempUsers ) {
				// Managers are keyed by contractorId, and entries without one are skipped.
				if( String.IsNullOrEmpty( user["contractorId"].ToString() ) ) continue;

				string personsQuery = String.Format( "INSERT INTO [##exФизические_лица_{0}] ([Код физического лица],[Адрес электронной почты],[ФИО],[Имя],[Фамилия],[Отчество],[Номер паспорта],[Кем выдан паспорт],[Мобильный_телефон],[Примечание])", spid );

				// lastName and firstName fill surname and name. typeName fills the patronymic and
				// is also the third part of the full name. officeId goes into the passport-number
				// column.
				personsQuery = personsQuery + String.Format( "SELECT '{0}', '{1}', Trim('{2} {3} {4}'), '{3}', '{2}', '{4}', '{5}','Репликационный код склада', '{6}', '{7}'",
				                                             SqlText( user["contractorId"] ),
				                                             SqlText( user["email"] ?? (JToken)"" ),
				                                             SqlText( user["lastName"] ?? (JToken)"" ),
				                                             SqlText( user["firstName"] ?? (JToken)"" ),
				                                             SqlText( user["typeName"] ?? (JToken)"" ),
				                                             SqlText( user["officeId"] ?? (JToken)"" ),
				                                             SqlText( user["phone"] ?? (JToken)"" ),
				                                             SqlText( user["comment"] ?? (JToken)"" ) );

				try {
					if( sqlCnn.ExecuteNonQuery( personsQuery ) < 0 ) {
						debugLog.Print( "ABCPGetUsers_ProcessResponse Физические_лица [{0}]. Ошибка при записи в таблицу.", user["userId"] );
					}
				} catch( Exception e ) {
					debugLog.PrintException( e, "ABCPGetUsers_ProcessResponse Физические_лица [{0}]", user["userId"] );
				}
			}
		}

		static Request ABCPGetGarage( SqlConnection sqlCnn, int spid, WebApiCredentials credentials, string partnerId, DebugLog debugLog ) {
			Request request = new Request();
			// One request per user; the callback receives partnerId so each car is linked back to
			// its owner.
			request.UriTemplate = new StringTemplate { Template = string.Format( "{0}/cp/users/garage?userlogin={1}&userpsw={2}&userId={3}",
			                                                        credentials.Host, credentials.User, credentials.Password, partnerId ) };

			request.Method = RequestMethod.GET;

			request.Callback = delegate ( HttpWebResponse response, Dictionary<string, object> vars ) {
				ABCPGetGarage_ProcessResponse( sqlCnn, spid, response, vars, partnerId, debugLog );
			};

			return request;
		}

		static void ABCPGetGarage_ProcessResponse( SqlConnection sqlCnn, int spid, HttpWebResponse response, Dictionary<string, object> variables, string partnerId, DebugLog debugLog ) {
			string responseString = RequestUtils.ReadResponseAsString( response );

			if( response.StatusCode != HttpStatusCode.OK ) {
				debugLog.Print( "Ошибка отправки запроса [{0}] {1}", response.StatusCode, response.StatusDescription );
				if( (int)response.StatusCode >= 400 ) ABCPReadResponseError( responseString, debugLog );
				return;
			}

			if( responseString.StartsWith( "{" ) ) {    /// error
				ABCPReadResponseError( responseString, debugLog ); return;
			}

			var json = JObject.Parse( "{results:" + responseString + "}" );

			var tempTransports = json["results"];

			foreach( JToken transport in tempTransports ) {
				// Cars without garageCarId are skipped, and garageCarId is the [_НашКод] key for
				// every row below.
				if( String.IsNullOrEmpty( transport["garageCarId"].ToString() ) ) continue;

				// Make, model and modification rows are written only when their text is non-empty,
				// each with code 0. The make row always has item-kind code 1.
				if( !String.IsNullOrEmpty( transport["manufacturer"].ToString() ) ) {
					string manufQuery = string.Format( "INSERT INTO [##exМарка_{0}] ([_НашКод],[Код марки],[Наименование марки],[Код вида изделия])", spid );
					manufQuery = manufQuery + string.Format( "SELECT '{0}' , 0,'{1}',1",
					                                         SqlText( transport["garageCarId"] ),
					                                         SqlText( transport["manufacturer"] ?? (JToken)"" ) );

					try {
						if( sqlCnn.ExecuteNonQuery( manufQuery ) < 0 ) {
							debugLog.Print( "ABCPGetGarage_ProcessResponse Марки [{0}]. Ошибка при записи в таблицу.", transport["manufacturer"] );
						}
					} catch( Exception e ) {
						debugLog.PrintException( e, "ABCPGetGarage_ProcessResponse Марки [{0}]", transport["manufacturer"] );
					}
				}

				if( !String.IsNullOrEmpty( transport["model"].ToString() ) ) {
					string modelQuery = string.Format( "INSERT INTO [##exМодель_{0}] ([_НашКод],[Код модели],[Наименование модели],[Код марки])", spid );
					modelQuery = modelQuery + string.Format( "SELECT '{0}' , 0,'{1}', 0",
					                                         SqlText( transport["garageCarId"] ),
					                                         SqlText( transport["model"] ?? (JToken)"" ) );

					try {
						if( sqlCnn.ExecuteNonQuery( modelQuery ) < 0 ) {
							debugLog.Print( "ABCPGetGarage_ProcessResponse Модель [{0}]. Ошибка при записи в таблицу.", transport["model"] );
						}
					} catch( Exception e ) {
						debugLog.PrintException( e, "ABCPGetGarage_ProcessResponse Модель [{0}]", transport["model"] );
					}
				}

				if( !String.IsNullOrEmpty( transport["modification"].ToString() ) ) {
					string modificationQuery = string.Format( "INSERT INTO [##exМодификация_{0}] ([_НашКод],[Код модификации],[Наименование модификации],[Код модели])", spid );
					modificationQuery = modificationQuery + string.Format( "SELECT '{0}' , 0,'{1}', 0",
					                                                       SqlText( transport["garageCarId"] ),
					                                                       SqlText( transport["modification"] ?? (JToken)"" ) );

					try {
						if( sqlCnn.ExecuteNonQuery( modificationQuery ) < 0 ) {
							debugLog.Print( "ABCPGetGarage_ProcessResponse Модификация [{0}]. Ошибка при записи в таблицу.", transport["modification"] );
						}
					} catch( Exception e ) {
						debugLog.PrintException( e, "ABCPGetGarage_ProcessResponse Модификация [{0}]", transport["modification"] );
					}
				}

				string transportQuery = string.Format( "INSERT INTO [##exТранспорт_{0}] ([_НашКод],[Код транспорта],[Код партнера],[Код_транспорта_для_импорта],[Код марки],[Код модели],[Код модификации],[VIN],[Номер транспорта],[Пробег])", spid );
				// The transport row is written for every car with an id. The frame goes into the
				// number column, and mileage is formatted with the dot-decimal format.
				transportQuery = transportQuery + string.Format( abcpNumFmt, "SELECT '{0}' , 0, 0,'{1}', 0, 0, 0,'{2}','{3}','{4}'",
				                                                 SqlText( partnerId, abcpNumFmt ),
				                                                 SqlText( transport["garageCarId"], abcpNumFmt ),
				                                                 SqlText( transport["vin"] ?? (JToken)"", abcpNumFmt ),
				                                                 SqlText( transport["frame"] ?? (JToken)"", abcpNumFmt ),
				                                                 SqlText( transport["mileage"] ?? (JToken)"", abcpNumFmt ) );

				try {
					if( sqlCnn.ExecuteNonQuery( transportQuery ) < 0 ) {
						debugLog.Print( "ABCPGetGarage_ProcessResponse Транспорт [{0}]. Ошибка при записи в таблицу.", transport["frame"] );
					}
				} catch( Exception e ) {
					debugLog.PrintException( e, "ABCPGetGarage_ProcessResponse Транспорт [{0}]", transport["frame"] );
				}
			}
		}

		/// <summary>
		/// Handles two error shapes: an object with errorCode and errorMessage, or one with an
		/// errors array logged item by item. An object with neither logs nothing.
		/// </summary>
		static void ABCPReadResponseError( string responseString, DebugLog debugLog ) {
			try {
				var errorObj = JObject.Parse( responseString );

				if( errorObj.Property( "errorCode" ) != null ) {
					debugLog.Print( "Ошибка получения данных: [{0}] {1}", errorObj.Property( "errorCode" ).Value, errorObj.Property( "errorMessage" ) );
				} else if( errorObj.Property( "errors" ) != null ) {
					debugLog.Print( "Ошибка обработки запроса:" );
					foreach( var error in errorObj["errors"] ) {
						debugLog.Print( "- {0}", error );
					}
				}
			} catch( Exception exc ) {
				// Unparseable bodies, such as HTML error pages, are logged raw so the server's
				// reply is not lost.
				debugLog.Print( "Ошибка при чтении ошибок из ответа сервера :{0}", exc );
				debugLog.Print( "Ответ сервера: {0}", responseString );
			}
		}

		static string SqlText( object value ) {
			return SqlText( value, null );
		}

		/// <summary>
		/// A null value gives "", and formattable values use the given provider, so a double prints
		/// as 3.5 with abcpNumFmt. Single quotes are doubled so the text stays inside its SQL
		/// literal, e.g. O'Hara becomes O''Hara.
		/// </summary>
		static string SqlText( object value, IFormatProvider provider ) {
			if( value == null ) return "";
			IFormattable formattable = value as IFormattable;
			string text = formattable != null ? formattable.ToString( null, provider ) : value.ToString();
			return text.Replace( "'", "''" );
		}

		/// <summary>
		/// Host has its trailing slash removed and Password is already decrypted once
		/// GetCredentials returns.
		/// </summary>
		struct WebApiCredentials {
			public string Host, User, Password;
		}
	}
}
