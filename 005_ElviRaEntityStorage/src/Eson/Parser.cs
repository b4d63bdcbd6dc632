/*
 * Recursive-descent reader that turns text into calls on an IParseProcessor, which creates
 * entities and receives their properties; the parser itself builds only temporary lists. Text is a
 * series of top-level 'id = Type' entities. Each has a body of 'name: value' pairs in braces or
 * positional values in parentheses. Values may be scalars, nested entities (anonymous, typed or
 * carrying their own id) or one-level lists. Lookahead comes from TokenReader, and any mismatch
 * raises UnexpectedTokenException, which is wrapped per property in PropertyParseException.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;

namespace ElviRa.EntityStorage.Eson {
	public class Parser {
		public static void Parse(string eson, IParseProcessor processor) {
			if (eson == null) {
				throw new ArgumentNullException("eson");
			}

			using (TextReader reader = new StringReader(eson))
				Parse(new TokenReader(reader), processor);
		}

		private static void Parse(TokenReader reader, IParseProcessor processor) {
			// An empty or comment-only string yields no entities, because the loop sees EOF at
			// once.
			while (reader.PeekToken().Type != Tokenizer.TokenType.EOF)
				ParseTopLevelEntity(reader, processor);
		}

		private static void ParseTopLevelEntity(TokenReader reader, IParseProcessor processor) {
			// The first identifier is the entity's id and the one after '=' is its type, so 'a1 =
			// Person {...}' calls NewEntity("Person", "a1").
			string entityRef = ParseString(reader);
			Consume(reader, Tokenizer.TokenType.Equal);
			CreateEntity(reader, processor, ParseString(reader), entityRef);
		}

		private static void ParseEntityDef(TokenReader reader, IParseProcessor processor, object entityRef) {
			if (reader.PeekToken().Type == Tokenizer.TokenType.OpenCurly) {
				Consume(reader, Tokenizer.TokenType.OpenCurly);

				while (reader.PeekToken().Type != Tokenizer.TokenType.CloseCurly)
					ParseProperty(reader, processor, entityRef);

				Consume(reader, Tokenizer.TokenType.CloseCurly);
			} else if (reader.PeekToken().Type == Tokenizer.TokenType.OpenParen) {
				Consume(reader, Tokenizer.TokenType.OpenParen);

				// This position index is passed to GetPropertyName and still advances past an '@'
				// slot, so '(x @ z)' fills positions 0 and 2.
				int counter = 0;

				while (reader.PeekToken().Type != Tokenizer.TokenType.CloseParen) {
					ParseShortHand(reader, processor, entityRef, counter);
					counter++;
				}

				Consume(reader, Tokenizer.TokenType.CloseParen);
			} else {
				ThrowUnexpectedToken(reader.PeekToken(), Tokenizer.TokenType.OpenCurly, Tokenizer.TokenType.OpenParen);
			}
		}

		private static void ParseShortHand(TokenReader reader, IParseProcessor processor, object entityRef, int counter) {
			// '@' leaves the property at this position untouched.
			if (reader.PeekToken().Type == Tokenizer.TokenType.DefaultValue) {
				Consume(reader, Tokenizer.TokenType.DefaultValue);
				return;
			}

			string propertyName = processor.GetPropertyName(entityRef, counter);
			object propertyValue = ParsePropertyValue(reader, processor, propertyName, entityRef, true);
			SetProperty(entityRef, processor, propertyName, propertyValue);
		}

		private static void ParseProperty(TokenReader reader, IParseProcessor processor, object entityRef) {
			string propertyName = ParseString(reader);
			Consume(reader, Tokenizer.TokenType.Colon);

			// Wrapping adds the entity and property to the message, and nested failures wrap
			// again, so the message reads from the outer property inward. Tokenizer errors pass
			// through unwrapped.
			try {
				object propertyValue = ParsePropertyValue(reader, processor, propertyName, entityRef, true);
				SetProperty(entityRef, processor, propertyName, propertyValue);
			} catch (UnexpectedTokenException e) {
				throw new PropertyParseException(entityRef, propertyName, e);
			} catch (PropertyParseException e) {
				throw new PropertyParseException(entityRef, propertyName, e);
			}
		}

		private static void SetProperty(object entityRef, IParseProcessor processor, string propertyName, object propertyValue) {
			// A list value becomes one AddValue call per item, so an empty list '[]' reaches the
			// processor as no call at all.
			if (propertyValue is IList) {
				foreach (object entity in ((IList) propertyValue))
					processor.AddValue(entityRef, propertyName, entity);
			} else {
				processor.SetProperty(entityRef, propertyName, propertyValue);
			}
		}

		private static object ParsePropertyValue(TokenReader reader, IParseProcessor processor, string propertyName, object entityRef, bool supportLists) {
			if (reader.PeekToken().Type == Tokenizer.TokenType.OpenCurly) {
				return CreateEntity(reader, processor, entityRef, propertyName, null);
			}
			// Items are parsed with lists disabled, so a list directly inside a list fails as an
			// unexpected token.
			if (supportLists && reader.PeekToken().Type == Tokenizer.TokenType.OpenSquare) {
				Consume(reader, Tokenizer.TokenType.OpenSquare);
				IList list = new ArrayList();

				while (reader.PeekToken().Type != Tokenizer.TokenType.CloseSquare)
					list.Add(ParsePropertyValue(reader, processor, propertyName, entityRef, false));

				Consume(reader, Tokenizer.TokenType.CloseSquare);
				return list;
			}

			if (reader.PeekToken().Type == Tokenizer.TokenType.OpenParen)
				return CreateEntity(reader, processor, entityRef, propertyName, null);

			string propertyOrEntityType = ParseString(reader);
			Tokenizer.Token nextToken = reader.PeekToken();

			// After 'name: x =' the form decides the owner. 'x = Type {...}' makes a standalone
			// entity with id x. 'x = {...}' asks the processor for an entity of the property's
			// kind with id x.
			if (nextToken.Type == Tokenizer.TokenType.Equal) {
				Consume(reader, Tokenizer.TokenType.Equal);
				nextToken = reader.PeekToken();

				if (nextToken.Type == Tokenizer.TokenType.Identifier) {
					return CreateEntity(reader, processor, ParseString(reader), propertyOrEntityType);
				}
				if (nextToken.Type == Tokenizer.TokenType.OpenCurly) {
					return CreateEntity(reader, processor, entityRef, propertyName, propertyOrEntityType);
				}
				if (nextToken.Type == Tokenizer.TokenType.OpenParen) {
					return CreateEntity(reader, processor, entityRef, propertyName, propertyOrEntityType);
				}
				ThrowUnexpectedToken(nextToken, Tokenizer.TokenType.Identifier, Tokenizer.TokenType.OpenCurly, Tokenizer.TokenType.OpenParen);
			} else if (nextToken.Type == Tokenizer.TokenType.OpenCurly) {
				return CreateEntity(reader, processor, propertyOrEntityType, null);
			} else if (nextToken.Type == Tokenizer.TokenType.OpenParen) {
				return CreateEntity(reader, processor, propertyOrEntityType, null);
			} else {
				// Anything else is a plain scalar; whether it names another entity is left to the
				// processor.
				return propertyOrEntityType;
			}

			List<Tokenizer.TokenType> expected = new List<Tokenizer.TokenType>();
			expected.Add(Tokenizer.TokenType.OpenCurly);

			if (supportLists)
				expected.Add(Tokenizer.TokenType.OpenSquare);

			expected.Add(Tokenizer.TokenType.OpenParen);
			expected.Add(Tokenizer.TokenType.Identifier);
			ThrowUnexpectedToken(reader.PeekToken(), expected.ToArray());

			return null;
		}

		/// <summary>
		/// Both overloads create the entity through the processor, fill its body, then return the
		/// reference for the caller to set.
		/// </summary>
		private static object CreateEntity(TokenReader reader, IParseProcessor processor, string entityType, string entityid) {
			object entityRef = processor.NewEntity(entityType, entityid);
			ParseEntityDef(reader, processor, entityRef);
			return entityRef;
		}

		private static object CreateEntity(TokenReader reader, IParseProcessor processor, object entityRef, string propertyName, string entityId) {
			object newEntityRef = processor.NewEntity(entityRef, propertyName, entityId);
			ParseEntityDef(reader, processor, newEntityRef);
			return newEntityRef;
		}

		private static string ParseString(TokenReader reader) {
			return Consume(reader, Tokenizer.TokenType.Identifier);
		}

		/// <summary>
		/// The token is read unconditionally, so a mismatch consumes it before throwing.
		/// </summary>
		private static string Consume(TokenReader reader, Tokenizer.TokenType type) {
			Tokenizer.Token token = reader.ReadToken();

			if (token.Type != type)
				ThrowUnexpectedToken(token, type);

			return token.Value;
		}

		private static void ThrowUnexpectedToken(Tokenizer.Token token, params Tokenizer.TokenType[] expected) {
			throw new UnexpectedTokenException(token.Value, expected);
		}
	}
}
