using System;
using ElviRa.Relational;

namespace ElviRa.Meta {
	internal class FieldUpdateHelper {
		//separates FieldUpdateKeys out from other redunantly MakeKey'ed 
		//objects in an assetupdate based on token - which in this case
		//is nothing more than a string of the attribute name. The
		//helper base class also pairs it with this type of key to give
		//these keys some private space so they dont conflict with other
		//redundant objects with the same "token"

		static private object MakeFieldUpdateKey(AssetUpdateBase update, String Token) {
			return new Pair(update, "FieldUpdate_" + Token);
		}

		/// <summary>
		/// Returns the one FieldUpdate for this attribute token in this update, creating and
		/// storing it on first use.
		/// </summary>
		static public FieldUpdate LookupFieldUpdate(AssetUpdateBase update, String Token) {
			//try and get the fieldupdate out of redundant storage
			var key = MakeFieldUpdateKey(update, Token);
			var fieldUpdate = (FieldUpdate)update.Map[key];

			//if it doesn't exist, make one and add it to the redundant storage
			if (fieldUpdate == null) {
				update.Map[key] = fieldUpdate = new FieldUpdate(Token);
			}

			return fieldUpdate;
		}

		/// <summary>
		/// The original value expression is built once and cached, so repeated calls share it.
		/// </summary>
		static public Expression InternalOriginalExpression(AssetUpdateBase update, String Token, Func<AssetUpdateBase, Variable> CreateOriginalExpression) {
			var fieldUpdate = LookupFieldUpdate(update, Token);
			if (!fieldUpdate.HasOldValue) {
				fieldUpdate.OldValue = CreateOriginalExpression(update);
			}
			return fieldUpdate.OldValue;
		}

		/// <summary>
		/// A new value takes precedence; otherwise the field is unchanged and its cached original
		/// value stands in.
		/// </summary>
		static public Expression InternalFinalExpression(AssetUpdateBase update, String Token, Func<AssetUpdateBase, Variable> CreateOriginalExpression) {
			var fieldUpdate = LookupFieldUpdate(update, Token);
			if (fieldUpdate.HasNewValue) {
				return fieldUpdate.NewValue;
			}
			if (!fieldUpdate.HasOldValue) {
				fieldUpdate.OldValue = CreateOriginalExpression(update);
			}
			return fieldUpdate.OldValue;
		}
	}
}
