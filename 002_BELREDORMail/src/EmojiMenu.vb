''' <summary>
''' All members are Shared and build their text from literals on each call. Nothing is cached,
''' and there is no state between calls.
''' </summary>
Public Class EmojiMenu
	''' <summary>
	''' Returns a script that defines JSON.stringify and JSON.parse only when the engine has no
	''' working version. Date.prototype.toJSON and the primitive toJSON methods are added only
	''' when Date lacks one, so on engines with native JSON the script leaves everything as it
	''' was.
	''' </summary>
	Public Shared Function Getjson2() As String
		' The element only holds text, and its name is never used. Value returns the CDATA
		' text without its markers and without XML escaping, and nothing here serializes the
		' element.
		Dim emcss As New XElement("string")
		' Any double quote added to this script has to be doubled to keep the VB literal
		' intact.
		emcss.Add(New XCData("
                               //  json2.js
//  2016-10-28
//  Public Domain.
//  NO WARRANTY EXPRESSED OR IMPLIED. USE AT YOUR OWN RISK.
//  See http://www.JSON.org/js.html
//  This code should be minified before deployment.
//  See http://javascript.crockford.com/jsmin.html

//  USE YOUR OWN COPY. IT IS EXTREMELY UNWISE TO LOAD CODE FROM SERVERS YOU DO
//  NOT CONTROL.

//  This file creates a global JSON object containing two methods: stringify
//  and parse. This file provides the ES5 JSON capability to ES3 systems.
//  If a project might run on IE8 or earlier, then this file should be included.
//  This file does nothing on ES5 systems.

//      JSON.stringify(value, replacer, space)
//          value       any JavaScript value, usually an object or array.
//          replacer    an optional parameter that determines how object
//                      values are stringified for objects. It can be a
//                      function or an array of strings.
//          space       an optional parameter that specifies the indentation
//                      of nested structures. If it is omitted, the text will
//                      be packed without extra whitespace. If it is a number,
//                      it will specify the number of spaces to indent at each
//                      level. If it is a string (such as ""\t"" or ""&nbsp;""),
//                      it contains the characters used to indent at each level.
//          This method produces a JSON text from a JavaScript value.
//          When an object value is found, if the object contains a toJSON
//          method, its toJSON method will be called and the result will be
//          stringified. A toJSON method does not serialize: it returns the
//          value represented by the name/value pair that should be serialized,
//          or undefined if nothing should be serialized. The toJSON method
//          will be passed the key associated with the value, and this will be
//          bound to the value.

//          For example, this would serialize Dates as ISO strings.

//              Date.prototype.toJSON = function (key) {
//                  function f(n) {
//                      // Format integers to have at least two digits.
//                      return (n < 10)
//                          ? ""0"" + n
//                          : n;
//                  }
//                  return this.getUTCFullYear()   + ""-"" +
//                       f(this.getUTCMonth() + 1) + ""-"" +
//                       f(this.getUTCDate())      + ""T"" +
//                       f(this.getUTCHours())     + "":"" +
//                       f(this.getUTCMinutes())   + "":"" +
//                       f(this.getUTCSeconds())   + ""Z"";
//              };

//          You can provide an optional replacer method. It will be passed the
//          key and value of each member, with this bound to the containing
//          object. The value that is returned from your method will be
//          serialized. If your method returns undefined, then the member will
//          be excluded from the serialization.

//          If the replacer parameter is an array of strings, then it will be
//          used to select the members to be serialized. It filters the results
//          such that only members with keys listed in the replacer array are
//          stringified.

//          Values that do not have JSON representations, such as undefined or
//          functions, will not be serialized. Such values in objects will be
//          dropped; in arrays they will be replaced with null. You can use
//          a replacer function to replace those with JSON values.

//          JSON.stringify(undefined) returns undefined.

//          The optional space parameter produces a stringification of the
//          value that is filled with line breaks and indentation to make it
//          easier to read.

//          If the space parameter is a non-empty string, then that string will
//          be used for indentation. If the space parameter is a number, then
//          the indentation will be that many spaces.

//          Example:

//          text = JSON.stringify([""e"", {pluribus: ""unum""}]);
//          // text is '[""e"",{""pluribus"":""unum""}]'

//          text = JSON.stringify([""e"", {pluribus: ""unum""}], null, ""\t"");
//          // text is '[\n\t""e"",\n\t{\n\t\t""pluribus"": ""unum""\n\t}\n]'

//          text = JSON.stringify([new Date()], function (key, value) {
//              return this[key] instanceof Date
//                  ? ""Date("" + this[key] + "")""
//                  : value;
//          });
//          // text is '[""Date(---current time---)""]'

//      JSON.parse(text, reviver)
//          This method parses a JSON text to produce an object or array.
//          It can throw a SyntaxError exception.

//          The optional reviver parameter is a function that can filter and
//          transform the results. It receives each of the keys and values,
//          and its return value is used instead of the original value.
//          If it returns what it received, then the structure is not modified.
//          If it returns undefined then the member is deleted.

//          Example:

//          // Parse the text. Values that look like ISO date strings will
//          // be converted to Date objects.

//          myData = JSON.parse(text, function (key, value) {
//              var a;
//              if (typeof value === ""string"") {
//                  a =
//   /^(\d{4})-(\d{2})-(\d{2})T(\d{2}):(\d{2}):(\d{2}(?:\.\d*)?)Z$/.exec(value);
//                  if (a) {
//                      return new Date(Date.UTC(+a[1], +a[2] - 1, +a[3], +a[4],
//                          +a[5], +a[6]));
//                  }
//              }
//              return value;
//          });

//          myData = JSON.parse('[""Date(09/09/2001)""]', function (key, value) {
//              var d;
//              if (typeof value === ""string"" &&
//                      value.slice(0, 5) === ""Date("" &&
//                      value.slice(-1) === "")"") {
//                  d = new Date(value.slice(5, -1));
//                  if (d) {
//                      return d;
//                  }
//              }
//              return value;
//          });

//  This is a reference implementation. You are free to copy, modify, or
//  redistribute.

/*jslint
    eval, for, this
*/

/*property
    JSON, apply, call, charCodeAt, getUTCDate, getUTCFullYear, getUTCHours,
    getUTCMinutes, getUTCMonth, getUTCSeconds, hasOwnProperty, join,
    lastIndex, length, parse, prototype, push, replace, slice, stringify,
    test, toJSON, toString, valueOf
*/


// Create a JSON object only if one does not already exist. We create the
// methods in a closure to avoid creating global variables.

if (typeof JSON !== ""object"") {
    JSON = {};
}

(function () {
    ""use strict"";

    var rx_one = /^[\],:{}\s]*$/;
    var rx_two = /\\(?:[""\\\/bfnrt]|u[0-9a-fA-F]{4})/g;
    var rx_three = /""[^""\\\n\r]*""|true|false|null|-?\d+(?:\.\d*)?(?:[eE][+\-]?\d+)?/g;
    var rx_four = /(?:^|:|,)(?:\s*\[)+/g;
    var rx_escapable = /[\\""\u0000-\u001f\u007f-\u009f\u00ad\u0600-\u0604\u070f\u17b4\u17b5\u200c-\u200f\u2028-\u202f\u2060-\u206f\ufeff\ufff0-\uffff]/g;
    var rx_dangerous = /[\u0000\u00ad\u0600-\u0604\u070f\u17b4\u17b5\u200c-\u200f\u2028-\u202f\u2060-\u206f\ufeff\ufff0-\uffff]/g;

    function f(n) {
        // Format integers to have at least two digits.
        return n < 10
            ? ""0"" + n
            : n;
    }

    function this_value() {
        return this.valueOf();
    }

    if (typeof Date.prototype.toJSON !== ""function"") {

        Date.prototype.toJSON = function () {

            return isFinite(this.valueOf())
                ? this.getUTCFullYear() + ""-"" +
                        f(this.getUTCMonth() + 1) + ""-"" +
                        f(this.getUTCDate()) + ""T"" +
                        f(this.getUTCHours()) + "":"" +
                        f(this.getUTCMinutes()) + "":"" +
                        f(this.getUTCSeconds()) + ""Z""
                : null;
        };

        Boolean.prototype.toJSON = this_value;
        Number.prototype.toJSON = this_value;
        String.prototype.toJSON = this_value;
    }

    var gap;
    var indent;
    var meta;
    var rep;


    function quote(string) {

// If the string contains no control characters, no quote characters, and no
// backslash characters, then we can safely slap some quotes around it.
// Otherwise we must also replace the offending characters with safe escape
// sequences.

        rx_escapable.lastIndex = 0;
        return rx_escapable.test(string)
            ? ""\"""" + string.replace(rx_escapable, function (a) {
                var c = meta[a];
                return typeof c === ""string""
                    ? c
                    : ""\\u"" + (""0000"" + a.charCodeAt(0).toString(16)).slice(-4);
            }) + ""\""""
            : ""\"""" + string + ""\"""";
    }


    function str(key, holder) {

// Produce a string from holder[key].

        var i;          // The loop counter.
        var k;          // The member key.
        var v;          // The member value.
        var length;
        var mind = gap;
        var partial;
        var value = holder[key];

// If the value has a toJSON method, call it to obtain a replacement value.

        if (value && typeof value === ""object"" &&
                typeof value.toJSON === ""function"") {
            value = value.toJSON(key);
        }

// If we were called with a replacer function, then call the replacer to
// obtain a replacement value.

        if (typeof rep === ""function"") {
            value = rep.call(holder, key, value);
        }

// What happens next depends on the value's type.

        switch (typeof value) {
        case ""string"":
            return quote(value);

        case ""number"":

// JSON numbers must be finite. Encode non-finite numbers as null.

            return isFinite(value)
                ? String(value)
                : ""null"";

        case ""boolean"":
        case ""null"":

// If the value is a boolean or null, convert it to a string. Note:
// typeof null does not produce ""null"". The case is included here in
// the remote chance that this gets fixed someday.

            return String(value);

// If the type is ""object"", we might be dealing with an object or an array or
// null.

        case ""object"":

// Due to a specification blunder in ECMAScript, typeof null is ""object"",
// so watch out for that case.

            if (!value) {
                return ""null"";
            }

// Make an array to hold the partial results of stringifying this object value.

            gap += indent;
            partial = [];

// Is the value an array?

            if (Object.prototype.toString.apply(value) === ""[object Array]"") {

// The value is an array. Stringify every element. Use null as a placeholder
// for non-JSON values.

                length = value.length;
                for (i = 0; i < length; i += 1) {
                    partial[i] = str(i, value) || ""null"";
                }

// Join all of the elements together, separated with commas, and wrap them in
// brackets.

                v = partial.length === 0
                    ? ""[]""
                    : gap
                        ? ""[\n"" + gap + partial.join("",\n"" + gap) + ""\n"" + mind + ""]""
                        : ""["" + partial.join("","") + ""]"";
                gap = mind;
                return v;
            }

// If the replacer is an array, use it to select the members to be stringified.

            if (rep && typeof rep === ""object"") {
                length = rep.length;
                for (i = 0; i < length; i += 1) {
                    if (typeof rep[i] === ""string"") {
                        k = rep[i];
                        v = str(k, value);
                        if (v) {
                            partial.push(quote(k) + (
                                gap
                                    ? "": ""
                                    : "":""
                            ) + v);
                        }
                    }
                }
            } else {

// Otherwise, iterate through all of the keys in the object.

                for (k in value) {
                    if (Object.prototype.hasOwnProperty.call(value, k)) {
                        v = str(k, value);
                        if (v) {
                            partial.push(quote(k) + (
                                gap
                                    ? "": ""
                                    : "":""
                            ) + v);
                        }
                    }
                }
            }

// Join all of the member texts together, separated with commas,
// and wrap them in braces.

            v = partial.length === 0
                ? ""{}""
                : gap
                    ? ""{\n"" + gap + partial.join("",\n"" + gap) + ""\n"" + mind + ""}""
                    : ""{"" + partial.join("","") + ""}"";
            gap = mind;
            return v;
        }
    }

// If the JSON object does not yet have a stringify method, give it one.

    if (typeof JSON.stringify !== ""function"") {
        meta = {    // table of character substitutions
            ""\b"": ""\\b"",
            ""\t"": ""\\t"",
            ""\n"": ""\\n"",
            ""\f"": ""\\f"",
            ""\r"": ""\\r"",
            ""\"""": ""\\\"""",
            ""\\"": ""\\\\""
        };
        JSON.stringify = function (value, replacer, space) {

// The stringify method takes a value and an optional replacer, and an optional
// space parameter, and returns a JSON text. The replacer can be a function
// that can replace values, or an array of strings that will select the keys.
// A default replacer method can be provided. Use of the space parameter can
// produce text that is more easily readable.

            var i;
            gap = """";
            indent = """";

// If the space parameter is a number, make an indent string containing that
// many spaces.

            if (typeof space === ""number"") {
                for (i = 0; i < space; i += 1) {
                    indent += "" "";
                }

// If the space parameter is a string, it will be used as the indent string.

            } else if (typeof space === ""string"") {
                indent = space;
            }

// If there is a replacer, it must be a function or an array.
// Otherwise, throw an error.

            rep = replacer;
            if (replacer && typeof replacer !== ""function"" &&
                    (typeof replacer !== ""object"" ||
                    typeof replacer.length !== ""number"")) {
                throw new Error(""JSON.stringify"");
            }

// Make a fake root object containing our value under the key of """".
// Return the result of stringifying the value.

            return str("""", {"""": value});
        };
    }


// If the JSON object does not yet have a parse method, give it one.

    if (typeof JSON.parse !== ""function"") {
        JSON.parse = function (text, reviver) {

// The parse method takes a text and an optional reviver function, and returns
// a JavaScript value if the text is a valid JSON text.

            var j;

            function walk(holder, key) {

// The walk method is used to recursively walk the resulting structure so
// that modifications can be made.

                var k;
                var v;
                var value = holder[key];
                if (value && typeof value === ""object"") {
                    for (k in value) {
                        if (Object.prototype.hasOwnProperty.call(value, k)) {
                            v = walk(value, k);
                            if (v !== undefined) {
                                value[k] = v;
                            } else {
                                delete value[k];
                            }
                        }
                    }
                }
                return reviver.call(holder, key, value);
            }


// Parsing happens in four stages. In the first stage, we replace certain
// Unicode characters with escape sequences. JavaScript handles many characters
// incorrectly, either silently deleting them, or treating them as line endings.

            text = String(text);
            rx_dangerous.lastIndex = 0;
            if (rx_dangerous.test(text)) {
                text = text.replace(rx_dangerous, function (a) {
                    return ""\\u"" +
                            (""0000"" + a.charCodeAt(0).toString(16)).slice(-4);
                });
            }

// In the second stage, we run the text against regular expressions that look
// for non-JSON patterns. We are especially concerned with ""()"" and ""new""
// because they can cause invocation, and ""="" because it can cause mutation.
// But just to be safe, we want to reject all unexpected forms.

// We split the second stage into 4 regexp operations in order to work around
// crippling inefficiencies in IE's and Safari's regexp engines. First we
// replace the JSON backslash pairs with ""@"" (a non-JSON character). Second, we
// replace all simple value tokens with ""]"" characters. Third, we delete all
// open brackets that follow a colon or comma or that begin the text. Finally,
// we look to see that the remaining characters are only whitespace or ""]"" or
// "","" or "":"" or ""{"" or ""}"". If that is so, then the text is safe for eval.

            if (
                rx_one.test(
                    text
                        .replace(rx_two, ""@"")
                        .replace(rx_three, ""]"")
                        .replace(rx_four, """")
                )
            ) {

// In the third stage we use the eval function to compile the text into a
// JavaScript structure. The ""{"" operator is subject to a syntactic ambiguity
// in JavaScript: it can begin a block or an object literal. We wrap the text
// in parens to eliminate the ambiguity.

                j = eval(""("" + text + "")"");

// In the optional fourth stage, we recursively walk the new structure, passing
// each name/value pair to a reviver function for possible transformation.

                return (typeof reviver === ""function"")
                    ? walk({"""": j}, """")
                    : j;
            }

// If the text is not JSON parseable, then a SyntaxError is thrown.

            throw new SyntaxError(""JSON.parse"");
        };
    }
}());
                               "))
		' Value gives back exactly the literal text.
		Return emcss.Value
	End Function


	''' <summary>
	''' Builds the picker stylesheet with image URLs based on ModCommon.EMOJIIMGPATH. The path
	''' is read on every call, so a change to it shows in the next stylesheet built.
	''' </summary>
	Public Shared Function GetEmojiCSS() As String


		' The path becomes an absolute URI, which is a file URI when EMOJIIMGPATH is a local
		' folder. This lets the url() rules resolve regardless of the page's own base address.
		Dim plugpath = Plugin.Func.ConvertApostrophe(New Uri(ModCommon.EMOJIIMGPATH, True).AbsoluteUri)
		' Unlike the two script builders, the stylesheet is built from plain string content rather
		' than a CDATA section. Value still returns the characters without XML escaping, so
		' selectors such as .emoji-box>ul and the quotes inside url() reach the browser as
		' written. The first chunk sizes each .emoji-menu at 16.6667%, which is one sixth of the
		' row. buildTmpl in the picker script creates one menu item for the recent list (catid -1)
		' and one for each of the five EmojiCategories lists, so six items fill the width. The
		' list area starts at top:24px, just below the 22px-high menu anchors.
		Dim emcss As New XElement("string")

		' This chunk ends with url(" and each later literal starts with a file name and the
		' closing quote. The Add calls must therefore stay in this order, alternating with
		' plugpath.
		emcss.Add("
body{margin: 0;padding: 0;overflow:hidden;}*{outline:0}ul{list-style:none;margin:0;padding:0}.emoji-box>ul{display:inline-block}.emoji-menu-list{overflow:hidden}.emoji-menu-list .emoji-menu{display:inline-block;width:16.6667%;text-align:center}.emoji-menu-list .emoji-menu a{display:inline-block;width:20px;height:22px;background-image:url(""")
		' This is the first of six insertions of the same path. The literal before it ends in
		' url(" and the next one begins with /menu-icons-new.png, so the joined rule reads
		' url("<path>/menu-icons-new.png"). The slash comes from the literal, so the path is
		' expected to end without one. The image is set once on every anchor in .emoji-menu-list
		' (20px by 22px), and the per-class rules that follow only move it. showCat removes and
		' appends " active" with its leading space, and the .emoji-menu.active selectors match
		' through exactly that class text.
		emcss.Add(plugpath)
		' menu-icons-new.png holds all menu icons in one column. Each menu class shows its
		' slice through a negative y offset, with a second offset for the .active state, so
		' these offsets must match that image.
		emcss.Add("/menu-icons-new.png"");background-color:transparent;background-repeat:no-repeat}.emoji-menu a.menu-recent{background-position:0 -268px}.emoji-menu.active a.menu-recent{background-position:0 -245px}.emoji-menu a.menu-smile{background-position:0 -24px}.emoji-menu.active a.menu-smile{background-position:0 -1px}.emoji-menu a.menu-flower{background-position:0 -126px}.emoji-menu.active a.menu-flower{background-position:0 -103px}.emoji-menu a.menu-bell{background-position:0 -78px}.emoji-menu.active a.menu-bell{background-position:0 -50px}.emoji-menu a.menu-car{background-position:0 -173px}.emoji-menu.active a.menu-car{background-position:0 -150px}.emoji-menu a.menu-grid{background-position:0 -222px}.emoji-menu.active a.menu-grid{background-position:0 -197px}#emoji-cat{height:100%}.emoji-cat-list{position:absolute;top:24px;left:0;overflow-x:hidden;overflow-y:auto;bottom:3px;right:0}.emoji-box .emoji-list{width:97%;display:none}.emoji-box .emoji-list.active{display:block}canvas{float:left}.emoji-list .img{background-color:transparent;background-repeat:no-repeat;background-position:-5px 0;border:1px solid transparent;cursor:pointer;padding:2px;width:20px;height:20px;display:inline-block;box-sizing:content-box}.icon-emoji{background-color:transparent;background-repeat:no-repeat;background-position:-5px 0;width:22px;height:22px;padding:2px;margin-bottom:-3px}.emoji-list .img:hover{border-color:#ddd}#preload span{width:0;height:0;display:inline-block}#emoji-list-0 .img,.emoji-cat-0,#preload0{background-image:url(""")
		' This second insertion opens the cat0.png rule. The category panels stay display:none
		' until showCat marks one active. The zero-size span with id preload0 inside #preload is
		' not hidden, so it still names the sheet while its panel is closed. buildTmpl creates one
		' such span per category, from preload0 to preload4, as it walks EmojiCategories.
		emcss.Add(plugpath)
		' Each sheet rule serves the panel id, the emoji-cat-N class on converted or recent
		' emoji, and the preloadN span. N must equal the category index in EmojiCategories.
		emcss.Add("/cat0.png"")}#emoji-list-1 .img,.emoji-cat-1,#preload1{background-image:url(""")
		' This third insertion is for cat1.png. Inside each sheet, buildTmpl places emoji in rows
		' of nine on a 24px grid and writes the offset as an inline style. Column w and row z each
		' give 2px for index 0 and -(24*index - 2)px otherwise. For example, take the eleventh
		' emoji of a list (u = 10). At u = 9 the column wraps to 0 and the row becomes 1, so u =
		' 10 has w = 1 and z = 1 and gets background-position -22px -22px. The first emoji (w = 0,
		' z = 0) gets 2px 2px.
		emcss.Add(plugpath)
		' cat1 serves panel #emoji-list-1, which holds the second list in EmojiCategories. Its
		' menu item gets class C[1], menu-flower, whose offsets are the -126px and -103px pair in
		' the menu chunk. The category index ties three things together: the position of the list
		' in EmojiCategories, the position of the class name in the C array, and the N in these
		' selectors. All three must move together if a category is reordered.
		emcss.Add("/cat1.png"")}#emoji-list-2 .img,.emoji-cat-2,#preload2{background-image:url(""")
		' This fourth insertion opens the cat2.png rule. Each literal around these insertions
		' holds a CSS url("...") whose quote marks are written doubled for VB. A single quote mark
		' would end the VB literal at that point, so each one must stay doubled. The closing quote
		' in the following literal must match the opening one here.
		emcss.Add(plugpath)
		' cat2 is used by panel #emoji-list-2 and menu class menu-bell. Items in the recent panel,
		' whose id is emoji-list--1, match none of the #emoji-list-N selectors. newRecentEmoji
		' gives each of them the class emoji-cat-N for the category it was picked from. Such an
		' item therefore borrows this sheet through .emoji-cat-2, together with the position
		' string stored when it was first picked.
		emcss.Add("/cat2.png"")}#emoji-list-3 .img,.emoji-cat-3,#preload3{background-image:url(""")
		' This fifth insertion opens cat3.png. Converted message text also relies on these rules.
		' The image function in SMXIcons emits an img with class icon-emoji emoji-cat-N, a data:
		' GIF as its src and an inline background-position. .icon-emoji sets the 22px box and the
		' .emoji-cat-N rule supplies the sheet. The inline position outranks the -5px 0 default of
		' .icon-emoji.
		emcss.Add(plugpath)
		' cat3 goes with panel #emoji-list-3 and menu class menu-car. That list contains the flag
		' entries, whose keys, such as 1f1ef-1f1f5, join two code points with a hyphen. The key is
		' stored only in the file attribute and in mapping. The position in the sheet comes from
		' the list index like any other entry, so the hyphen plays no part in this stylesheet.
		emcss.Add("/cat3.png"")}#emoji-list-4 .img,.emoji-cat-4,#preload4{background-image:url(""")
		' This sixth and last insertion is for cat4.png, the sheet of the fifth list, whose menu
		' class C[4] is menu-grid. Only indexes 0 to 4 have rules. A sixth EmojiCategories list
		' would also need its own url rule here, a name in C and a matching slice in
		' menu-icons-new.png. With seven menu items, the 16.6667% menu width would no longer fill
		' the row exactly.
		emcss.Add(plugpath)
		' The closing literal ends the cat4 rule and styles .scrollbot-inner-parent, the class
		' scrollbot gives the div it moves the panel contents into. The min-width and min-height
		' keep that div filling the list area even when a panel holds few emoji. The trailing
		' newline and indentation are part of the returned text, and whitespace after the last
		' rule has no effect in CSS.
		emcss.Add("/cat4.png"")}.scrollbot-inner-parent{min-width:100%;min-height:100%}
          ")
		Return emcss.Value
	End Function
	''' <summary>
	''' Returns the picker script: the custom scrollbar, the emoji tables in SmxEmojiConfig,
	''' SMXIcons, and emojishow(ckey). emojishow expects an element with id emoji-box in the
	''' page.
	''' </summary>
	Public Shared Function Getemojijs() As String


		' Loading this script defines the picker but does not run it. emojishow(ckey) creates
		' window.smx_emoji and calls buildTmpl, which builds the menu row and one panel per
		' EmojiCategories list plus the recent panel. buildTmpl also fills mapping with one :name:
		' key per alias and opens the recent panel when stored picks exist, otherwise panel 0. A
		' click on an emoji span goes to Storage.Set, which counts repeats in localStorage or
		' through window.external.setStorge. It then goes to onSelect, which passes the unicode
		' text and ckey to window.external.ConvertEmoji. Recent items sort by count, highest
		' first: counts a=3 and b=5 give the order b, a.
		Dim emcss As New XElement("string")
		' Each double quote in this JavaScript is written twice because the script sits in a
		' VB string literal. VB does not treat backslashes as escapes, so they reach the
		' browser exactly as written here.
		emcss.Add(New XCData("
window.onerror = function (errorMsg, url, lineNumber, column, errorObj) {
    return true;
};window.scrollbot=function(c,d){var a=this;this.orgPar=c;this.sbw=void 0==d?10:d;this.parContent=this.orgPar.childNodes;this.newPar=document.createElement(""div"");this.sbContainer=document.createElement(""div"");this.sbHolder=document.createElement(""div"");this.sb=document.createElement(""div"");this.inP=document.createElement(""div"");this.newPar.className=""scrollbot-outer-parent"";this.sbHolder.className=""scrollbot-scrollbar-holder"";this.sb.className=""scrollbot-scrollbar"";this.inP.className=""scrollbot-inner-parent"";
this.newPar.style.position=""relative"";this.newPar.style.height=""100%"";this.newPar.style.overflow=""hidden"";c=0;for(d=this.parContent.length;c<d;c++)this.inP.appendChild(this.parContent[0]);this.inPWidth=this.orgPar.clientWidth+this.sbw+""px"";this.inP.style.cssText=""height:""+this.orgPar.style.height+"";overflow-y:auto;overflow-x:hidden;width:""+this.inPWidth+"";"";this.inP.style.height=this.orgPar.clientHeight+""px"";this.newPar.appendChild(this.inP);this.sbHolder.appendChild(this.sb);this.newPar.appendChild(this.sbHolder);
this.orgPar.appendChild(this.newPar);this.sbHeight=100*this.orgPar.clientHeight/this.inP.scrollHeight;this.mdown=!1;this.onScroll=function(b){a.onScrollF=b};this.scrollBar={scrollBar:a.sb,width:a.sbw+""px"",height:a.sbHeight+""%"",position:""absolute"",right:0,top:0,backgroundColor:""grey"",borderRadius:""15px""};this.scrollBarHolder={scrollBarHolder:a.sbHolder,width:a.sbw+""px"",height:""100%"",position:""absolute"",right:0,top:0,backgroundColor:""darkgrey"",borderRadius:""15px""};for(a.p in this.scrollBar)this.sb.style[a.p]=
this.scrollBar[a.p];for(a.p in this.scrollBarHolder)this.sbHolder.style[a.p]=this.scrollBarHolder[a.p];this.inP.onscroll=function(){a.sb.style.top=100*a.inP.scrollTop/a.inP.scrollHeight+(a.sbHeight-parseFloat(a.scrollBar.height))*a.inP.scrollTop/(a.inP.scrollHeight-a.inP.clientHeight)+""%"";a.scrollBar.top=a.sb.style.top;if(""onScrollF""in a)a.onScrollF()};this.sb.onmousedown=function(b){a.mdown=!0;a.posCorrection=b.pageY-a.sb.getBoundingClientRect().top;a.btmCorrection=100*a.sb.clientHeight/a.newPar.clientHeight;
return!1};this.orgPar.onmouseup=function(){a.mdown=!1};this.orgPar.onmousemove=function(b){if(a.mdown){document.selection?document.selection.empty():window.getSelection().removeAllRanges();a.relY=b.pageY-a.newPar.getBoundingClientRect().top;a.pC=100*(a.relY-a.posCorrection)/a.newPar.clientHeight;0<=a.pC&&100>=a.pC+a.btmCorrection?(a.sb.style.top=a.pC+""%"",a.inP.scrollTop=(parseFloat(a.sb.style.top)-(a.sbHeight-parseFloat(a.scrollBar.height))*a.inP.scrollTop/(a.inP.scrollHeight-a.inP.clientHeight))*
a.inP.scrollHeight/100):0>a.pC&&0<parseFloat(a.sb.style.top)&&(a.sb.style.top=""0%"",a.inP.scrollTop=0);if(""onScrollF""in a)a.onScrollF();a.scrollBar.top=a.sb.style.top}else return!1};this.refresh=function(){a.inP.scrollTop=0;""function""===typeof a.inP.scrollTo&&a.inP.scrollTo(0,0);a.inP.style.width=a.orgPar.clientWidth+this.sbw+""px"";a.inP.style.height=a.orgPar.clientHeight+""px"";a.sbHeight=100*this.orgPar.clientHeight/this.inP.scrollHeight;a.scrollBar.height=parseFloat(a.scrollBar.height)==a.sbHeight?
a.scrollBar.height:a.sbHeight+""%"";a.inP.scrollHeight>a.inP.clientHeight?(a.sb.parentNode.style.display="""",a.sb.style.height=a.scrollBar.height):a.sb.parentNode.style.display=""none""};this.setStyle=function(b,c){if(void 0!=b)for(a.x in""height""in b&&(b.height=100*parseFloat(b.height)/a.newPar.clientHeight+""%""),b)a.scrollBar[a.x]=b[a.x],a.sb.style[a.x]=b[a.x];if(void 0!=c)for(a.x in c)a.scrollBarHolder[a.x]=c[a.x],a.sbHolder.style[a.x]=c[a.x];return a}};
window.SmxEmojiConfig={};
(function(a){a.Emoji={""00a9"":[""\u00a9"",[""copyright""]],""00ae"":[""\u00ae"",[""registered""]],""203c"":[""\u203c"",[""bangbang""]],2049:[""\u2049"",[""interrobang""]],2122:[""\u2122"",[""tm""]],2139:[""\u2139"",[""information_source""]],2194:[""\u2194"",[""left_right_arrow""]],2195:[""\u2195"",[""arrow_up_down""]],2196:[""\u2196"",[""arrow_upper_left""]],2197:[""\u2197"",[""arrow_upper_right""]],2198:[""\u2198"",[""arrow_lower_right""]],2199:[""\u2199"",[""arrow_lower_left""]],""21a9"":[""\u21a9"",[""leftwards_arrow_with_hook""]],""21aa"":[""\u21aa"",[""arrow_right_hook""]],
""231a"":[""\u231a"",[""watch""]],""231b"":[""\u231b"",[""hourglass""]],""23e9"":[""\u23e9"",[""fast_forward""]],""23ea"":[""\u23ea"",[""rewind""]],""23eb"":[""\u23eb"",[""arrow_double_up""]],""23ec"":[""\u23ec"",[""arrow_double_down""]],""23f0"":[""\u23f0"",[""alarm_clock""]],""23f3"":[""\u23f3"",[""hourglass_flowing_sand""]],""24c2"":[""\u24c2"",[""m""]],""25aa"":[""\u25aa"",[""black_small_square""]],""25ab"":[""\u25ab"",[""white_small_square""]],""25b6"":[""\u25b6"",[""arrow_forward""]],""25c0"":[""\u25c0"",[""arrow_backward""]],""25fb"":[""\u25fb"",[""white_medium_square""]],
""25fc"":[""\u25fc"",[""black_medium_square""]],""25fd"":[""\u25fd"",[""white_medium_small_square""]],""25fe"":[""\u25fe"",[""black_medium_small_square""]],2600:[""\u2600"",[""sunny""]],2601:[""\u2601"",[""cloud""]],""260e"":[""\u260e"",[""phone"",""telephone""]],2611:[""\u2611"",[""ballot_box_with_check""]],2614:[""\u2614"",[""umbrella""]],2615:[""\u2615"",[""coffee""]],""261d"":[""\u261d"",[""point_up""]],""263a"":[""\u263a"",[""relaxed""]],2648:[""\u2648"",[""aries""]],2649:[""\u2649"",[""taurus""]],""264a"":[""\u264a"",[""gemini""]],""264b"":[""\u264b"",[""cancer""]],""264c"":[""\u264c"",
[""leo""]],""264d"":[""\u264d"",[""virgo""]],""264e"":[""\u264e"",[""libra""]],""264f"":[""\u264f"",[""scorpius""]],2650:[""\u2650"",[""sagittarius""]],2651:[""\u2651"",[""capricorn""]],2652:[""\u2652"",[""aquarius""]],2653:[""\u2653"",[""pisces""]],2660:[""\u2660"",[""spades""]],2663:[""\u2663"",[""clubs""]],2665:[""\u2665"",[""hearts""]],2666:[""\u2666"",[""diamonds""]],2668:[""\u2668"",[""hotsprings""]],""267b"":[""\u267b"",[""recycle""]],""267f"":[""\u267f"",[""wheelchair""]],2693:[""\u2693"",[""anchor""]],""26a0"":[""\u26a0"",[""warning""]],""26a1"":[""\u26a1"",[""zap""]],""26aa"":[""\u26aa"",
[""white_circle""]],""26ab"":[""\u26ab"",[""black_circle""]],""26bd"":[""\u26bd"",[""soccer""]],""26be"":[""\u26be"",[""baseball""]],""26c4"":[""\u26c4"",[""snowman""]],""26c5"":[""\u26c5"",[""partly_sunny""]],""26ce"":[""\u26ce"",[""ophiuchus""]],""26d4"":[""\u26d4"",[""no_entry""]],""26ea"":[""\u26ea"",[""church""]],""26f2"":[""\u26f2"",[""fountain""]],""26f3"":[""\u26f3"",[""golf""]],""26f5"":[""\u26f5"",[""boat"",""sailboat""]],""26fa"":[""\u26fa"",[""tent""]],""26fd"":[""\u26fd"",[""fuelpump""]],2702:[""\u2702"",[""scissors""]],2705:[""\u2705"",[""white_check_mark""]],2708:[""\u2708"",
[""airplane""]],2709:[""\u2709"",[""email"",""envelope""]],""270a"":[""\u270a"",[""fist""]],""270b"":[""\u270b"",[""hand"",""raised_hand""]],""270c"":[""\u270c"",[""v""]],""270f"":[""\u270f"",[""pencil2""]],2712:[""\u2712"",[""black_nib""]],2714:[""\u2714"",[""heavy_check_mark""]],2716:[""\u2716"",[""heavy_multiplication_x""]],2728:[""\u2728"",[""sparkles""]],2733:[""\u2733"",[""eight_spoked_asterisk""]],2734:[""\u2734"",[""eight_pointed_black_star""]],2744:[""\u2744"",[""snowflake""]],2747:[""\u2747"",[""sparkle""]],""274c"":[""\u274c"",[""x""]],""274e"":[""\u274e"",[""negative_squared_cross_mark""]],
2753:[""\u2753"",[""question""]],2754:[""\u2754"",[""grey_question""]],2755:[""\u2755"",[""grey_exclamation""]],2757:[""\u2757"",[""exclamation"",""heavy_exclamation_mark""]],2764:[""\u2764"",[""heart""],""<3""],2795:[""\u2795"",[""heavy_plus_sign""]],2796:[""\u2796"",[""heavy_minus_sign""]],2797:[""\u2797"",[""heavy_division_sign""]],""27a1"":[""\u27a1"",[""arrow_right""]],""27b0"":[""\u27b0"",[""curly_loop""]],""27bf"":[""\u27bf"",[""loop""]],2934:[""\u2934"",[""arrow_heading_up""]],2935:[""\u2935"",[""arrow_heading_down""]],""2b05"":[""\u2b05"",[""arrow_left""]],
""2b06"":[""\u2b06"",[""arrow_up""]],""2b07"":[""\u2b07"",[""arrow_down""]],""2b1b"":[""\u2b1b"",[""black_large_square""]],""2b1c"":[""\u2b1c"",[""white_large_square""]],""2b50"":[""\u2b50"",[""star""]],""2b55"":[""\u2b55"",[""o""]],3030:[""\u3030"",[""wavy_dash""]],""303d"":[""\u303d"",[""part_alternation_mark""]],3297:[""\u3297"",[""congratulations""]],3299:[""\u3299"",[""secret""]],""1f004"":[""\ud83c\udc04"",[""mahjong""]],""1f0cf"":[""\ud83c\udccf"",[""black_joker""]],""1f170"":[""\ud83c\udd70"",[""a""]],""1f171"":[""\ud83c\udd71"",[""b""]],""1f17e"":[""\ud83c\udd7e"",[""o2""]],
""1f17f"":[""\ud83c\udd7f"",[""parking""]],""1f18e"":[""\ud83c\udd8e"",[""ab""]],""1f191"":[""\ud83c\udd91"",[""cl""]],""1f192"":[""\ud83c\udd92"",[""cool""]],""1f193"":[""\ud83c\udd93"",[""free""]],""1f194"":[""\ud83c\udd94"",[""id""]],""1f195"":[""\ud83c\udd95"",[""new""]],""1f196"":[""\ud83c\udd96"",[""ng""]],""1f197"":[""\ud83c\udd97"",[""ok""]],""1f198"":[""\ud83c\udd98"",[""sos""]],""1f199"":[""\ud83c\udd99"",[""up""]],""1f19a"":[""\ud83c\udd9a"",[""vs""]],""1f201"":[""\ud83c\ude01"",[""koko""]],""1f202"":[""\ud83c\ude02"",[""sa""]],""1f21a"":[""\ud83c\ude1a"",[""u7121""]],""1f22f"":[""\ud83c\ude2f"",
[""u6307""]],""1f232"":[""\ud83c\ude32"",[""u7981""]],""1f233"":[""\ud83c\ude33"",[""u7a7a""]],""1f234"":[""\ud83c\ude34"",[""u5408""]],""1f235"":[""\ud83c\ude35"",[""u6e80""]],""1f236"":[""\ud83c\ude36"",[""u6709""]],""1f237"":[""\ud83c\ude37"",[""u6708""]],""1f238"":[""\ud83c\ude38"",[""u7533""]],""1f239"":[""\ud83c\ude39"",[""u5272""]],""1f23a"":[""\ud83c\ude3a"",[""u55b6""]],""1f250"":[""\ud83c\ude50"",[""ideograph_advantage""]],""1f251"":[""\ud83c\ude51"",[""accept""]],""1f300"":[""\ud83c\udf00"",[""cyclone""]],""1f301"":[""\ud83c\udf01"",[""foggy""]],""1f302"":[""\ud83c\udf02"",
[""closed_umbrella""]],""1f303"":[""\ud83c\udf03"",[""night_with_stars""]],""1f304"":[""\ud83c\udf04"",[""sunrise_over_mountains""]],""1f305"":[""\ud83c\udf05"",[""sunrise""]],""1f306"":[""\ud83c\udf06"",[""city_sunset""]],""1f307"":[""\ud83c\udf07"",[""city_sunrise""]],""1f308"":[""\ud83c\udf08"",[""rainbow""]],""1f309"":[""\ud83c\udf09"",[""bridge_at_night""]],""1f30a"":[""\ud83c\udf0a"",[""ocean""]],""1f30b"":[""\ud83c\udf0b"",[""volcano""]],""1f30c"":[""\ud83c\udf0c"",[""milky_way""]],""1f30d"":[""\ud83c\udf0d"",[""earth_africa""]],""1f30e"":[""\ud83c\udf0e"",[""earth_americas""]],
""1f30f"":[""\ud83c\udf0f"",[""earth_asia""]],""1f310"":[""\ud83c\udf10"",[""globe_with_meridians""]],""1f311"":[""\ud83c\udf11"",[""new_moon""]],""1f312"":[""\ud83c\udf12"",[""waxing_crescent_moon""]],""1f313"":[""\ud83c\udf13"",[""first_quarter_moon""]],""1f314"":[""\ud83c\udf14"",[""moon"",""waxing_gibbous_moon""]],""1f315"":[""\ud83c\udf15"",[""full_moon""]],""1f316"":[""\ud83c\udf16"",[""waning_gibbous_moon""]],""1f317"":[""\ud83c\udf17"",[""last_quarter_moon""]],""1f318"":[""\ud83c\udf18"",[""waning_crescent_moon""]],""1f319"":[""\ud83c\udf19"",[""crescent_moon""]],
""1f320"":[""\ud83c\udf20"",[""stars""]],""1f31a"":[""\ud83c\udf1a"",[""new_moon_with_face""]],""1f31b"":[""\ud83c\udf1b"",[""first_quarter_moon_with_face""]],""1f31c"":[""\ud83c\udf1c"",[""last_quarter_moon_with_face""]],""1f31d"":[""\ud83c\udf1d"",[""full_moon_with_face""]],""1f31e"":[""\ud83c\udf1e"",[""sun_with_face""]],""1f31f"":[""\ud83c\udf1f"",[""star2""]],""1f330"":[""\ud83c\udf30"",[""chestnut""]],""1f331"":[""\ud83c\udf31"",[""seedling""]],""1f332"":[""\ud83c\udf32"",[""evergreen_tree""]],""1f333"":[""\ud83c\udf33"",[""deciduous_tree""]],""1f334"":[""\ud83c\udf34"",
[""palm_tree""]],""1f335"":[""\ud83c\udf35"",[""cactus""]],""1f337"":[""\ud83c\udf37"",[""tulip""]],""1f338"":[""\ud83c\udf38"",[""cherry_blossom""]],""1f339"":[""\ud83c\udf39"",[""rose""]],""1f33a"":[""\ud83c\udf3a"",[""hibiscus""]],""1f33b"":[""\ud83c\udf3b"",[""sunflower""]],""1f33c"":[""\ud83c\udf3c"",[""blossom""]],""1f33d"":[""\ud83c\udf3d"",[""corn""]],""1f33e"":[""\ud83c\udf3e"",[""ear_of_rice""]],""1f33f"":[""\ud83c\udf3f"",[""herb""]],""1f340"":[""\ud83c\udf40"",[""four_leaf_clover""]],""1f341"":[""\ud83c\udf41"",[""maple_leaf""]],""1f342"":[""\ud83c\udf42"",[""fallen_leaf""]],
""1f343"":[""\ud83c\udf43"",[""leaves""]],""1f344"":[""\ud83c\udf44"",[""mushroom""]],""1f345"":[""\ud83c\udf45"",[""tomato""]],""1f346"":[""\ud83c\udf46"",[""eggplant""]],""1f347"":[""\ud83c\udf47"",[""grapes""]],""1f348"":[""\ud83c\udf48"",[""melon""]],""1f349"":[""\ud83c\udf49"",[""watermelon""]],""1f34a"":[""\ud83c\udf4a"",[""tangerine""]],""1f34b"":[""\ud83c\udf4b"",[""lemon""]],""1f34c"":[""\ud83c\udf4c"",[""banana""]],""1f34d"":[""\ud83c\udf4d"",[""pineapple""]],""1f34e"":[""\ud83c\udf4e"",[""apple""]],""1f34f"":[""\ud83c\udf4f"",[""green_apple""]],""1f350"":[""\ud83c\udf50"",
[""pear""]],""1f351"":[""\ud83c\udf51"",[""peach""]],""1f352"":[""\ud83c\udf52"",[""cherries""]],""1f353"":[""\ud83c\udf53"",[""strawberry""]],""1f354"":[""\ud83c\udf54"",[""hamburger""]],""1f355"":[""\ud83c\udf55"",[""pizza""]],""1f356"":[""\ud83c\udf56"",[""meat_on_bone""]],""1f357"":[""\ud83c\udf57"",[""poultry_leg""]],""1f358"":[""\ud83c\udf58"",[""rice_cracker""]],""1f359"":[""\ud83c\udf59"",[""rice_ball""]],""1f35a"":[""\ud83c\udf5a"",[""rice""]],""1f35b"":[""\ud83c\udf5b"",[""curry""]],""1f35c"":[""\ud83c\udf5c"",[""ramen""]],""1f35d"":[""\ud83c\udf5d"",[""spaghetti""]],
""1f35e"":[""\ud83c\udf5e"",[""bread""]],""1f35f"":[""\ud83c\udf5f"",[""fries""]],""1f360"":[""\ud83c\udf60"",[""sweet_potato""]],""1f361"":[""\ud83c\udf61"",[""dango""]],""1f362"":[""\ud83c\udf62"",[""oden""]],""1f363"":[""\ud83c\udf63"",[""sushi""]],""1f364"":[""\ud83c\udf64"",[""fried_shrimp""]],""1f365"":[""\ud83c\udf65"",[""fish_cake""]],""1f366"":[""\ud83c\udf66"",[""icecream""]],""1f367"":[""\ud83c\udf67"",[""shaved_ice""]],""1f368"":[""\ud83c\udf68"",[""ice_cream""]],""1f369"":[""\ud83c\udf69"",[""doughnut""]],""1f36a"":[""\ud83c\udf6a"",[""cookie""]],""1f36b"":[""\ud83c\udf6b"",
[""chocolate_bar""]],""1f36c"":[""\ud83c\udf6c"",[""candy""]],""1f36d"":[""\ud83c\udf6d"",[""lollipop""]],""1f36e"":[""\ud83c\udf6e"",[""custard""]],""1f36f"":[""\ud83c\udf6f"",[""honey_pot""]],""1f370"":[""\ud83c\udf70"",[""cake""]],""1f371"":[""\ud83c\udf71"",[""bento""]],""1f372"":[""\ud83c\udf72"",[""stew""]],""1f373"":[""\ud83c\udf73"",[""egg""]],""1f374"":[""\ud83c\udf74"",[""fork_and_knife""]],""1f375"":[""\ud83c\udf75"",[""tea""]],""1f376"":[""\ud83c\udf76"",[""sake""]],""1f377"":[""\ud83c\udf77"",[""wine_glass""]],""1f378"":[""\ud83c\udf78"",[""cocktail""]],""1f379"":[""\ud83c\udf79"",
[""tropical_drink""]],""1f37a"":[""\ud83c\udf7a"",[""beer""]],""1f37b"":[""\ud83c\udf7b"",[""beers""]],""1f37c"":[""\ud83c\udf7c"",[""baby_bottle""]],""1f380"":[""\ud83c\udf80"",[""ribbon""]],""1f381"":[""\ud83c\udf81"",[""gift""]],""1f382"":[""\ud83c\udf82"",[""birthday""]],""1f383"":[""\ud83c\udf83"",[""jack_o_lantern""]],""1f384"":[""\ud83c\udf84"",[""christmas_tree""]],""1f385"":[""\ud83c\udf85"",[""santa""]],""1f386"":[""\ud83c\udf86"",[""fireworks""]],""1f387"":[""\ud83c\udf87"",[""sparkler""]],""1f388"":[""\ud83c\udf88"",[""balloon""]],""1f389"":[""\ud83c\udf89"",[""tada"",
""party""]],""1f38a"":[""\ud83c\udf8a"",[""confetti_ball""]],""1f38b"":[""\ud83c\udf8b"",[""tanabata_tree""]],""1f38c"":[""\ud83c\udf8c"",[""crossed_flags""]],""1f38d"":[""\ud83c\udf8d"",[""bamboo""]],""1f38e"":[""\ud83c\udf8e"",[""dolls""]],""1f38f"":[""\ud83c\udf8f"",[""flags""]],""1f390"":[""\ud83c\udf90"",[""wind_chime""]],""1f391"":[""\ud83c\udf91"",[""rice_scene""]],""1f392"":[""\ud83c\udf92"",[""school_satchel""]],""1f393"":[""\ud83c\udf93"",[""mortar_board""]],""1f3a0"":[""\ud83c\udfa0"",[""carousel_horse""]],""1f3a1"":[""\ud83c\udfa1"",[""ferris_wheel""]],""1f3a2"":[""\ud83c\udfa2"",
[""roller_coaster""]],""1f3a3"":[""\ud83c\udfa3"",[""fishing_pole_and_fish""]],""1f3a4"":[""\ud83c\udfa4"",[""microphone""]],""1f3a5"":[""\ud83c\udfa5"",[""movie_camera""]],""1f3a6"":[""\ud83c\udfa6"",[""cinema""]],""1f3a7"":[""\ud83c\udfa7"",[""headphones""]],""1f3a8"":[""\ud83c\udfa8"",[""art""]],""1f3a9"":[""\ud83c\udfa9"",[""tophat""]],""1f3aa"":[""\ud83c\udfaa"",[""circus_tent""]],""1f3ab"":[""\ud83c\udfab"",[""ticket""]],""1f3ac"":[""\ud83c\udfac"",[""clapper""]],""1f3ad"":[""\ud83c\udfad"",[""performing_arts""]],""1f3ae"":[""\ud83c\udfae"",[""video_game""]],""1f3af"":[""\ud83c\udfaf"",
[""dart""]],""1f3b0"":[""\ud83c\udfb0"",[""slot_machine""]],""1f3b1"":[""\ud83c\udfb1"",[""8ball""]],""1f3b2"":[""\ud83c\udfb2"",[""game_die""]],""1f3b3"":[""\ud83c\udfb3"",[""bowling""]],""1f3b4"":[""\ud83c\udfb4"",[""flower_playing_cards""]],""1f3b5"":[""\ud83c\udfb5"",[""musical_note""]],""1f3b6"":[""\ud83c\udfb6"",[""notes""]],""1f3b7"":[""\ud83c\udfb7"",[""saxophone""]],""1f3b8"":[""\ud83c\udfb8"",[""guitar""]],""1f3b9"":[""\ud83c\udfb9"",[""musical_keyboard""]],""1f3ba"":[""\ud83c\udfba"",[""trumpet""]],""1f3bb"":[""\ud83c\udfbb"",[""violin""]],""1f3bc"":[""\ud83c\udfbc"",
[""musical_score""]],""1f3bd"":[""\ud83c\udfbd"",[""running_shirt_with_sash""]],""1f3be"":[""\ud83c\udfbe"",[""tennis""]],""1f3bf"":[""\ud83c\udfbf"",[""ski""]],""1f3c0"":[""\ud83c\udfc0"",[""basketball""]],""1f3c1"":[""\ud83c\udfc1"",[""checkered_flag""]],""1f3c2"":[""\ud83c\udfc2"",[""snowboarder""]],""1f3c3"":[""\ud83c\udfc3"",[""runner"",""running""]],""1f3c4"":[""\ud83c\udfc4"",[""surfer""]],""1f3c6"":[""\ud83c\udfc6"",[""trophy""]],""1f3c7"":[""\ud83c\udfc7"",[""horse_racing""]],""1f3c8"":[""\ud83c\udfc8"",[""football""]],""1f3c9"":[""\ud83c\udfc9"",[""rugby_football""]],
""1f3ca"":[""\ud83c\udfca"",[""swimmer""]],""1f3e0"":[""\ud83c\udfe0"",[""house""]],""1f3e1"":[""\ud83c\udfe1"",[""house_with_garden""]],""1f3e2"":[""\ud83c\udfe2"",[""office""]],""1f3e3"":[""\ud83c\udfe3"",[""post_office""]],""1f3e4"":[""\ud83c\udfe4"",[""european_post_office""]],""1f3e5"":[""\ud83c\udfe5"",[""hospital""]],""1f3e6"":[""\ud83c\udfe6"",[""bank""]],""1f3e7"":[""\ud83c\udfe7"",[""atm""]],""1f3e8"":[""\ud83c\udfe8"",[""hotel""]],""1f3e9"":[""\ud83c\udfe9"",[""love_hotel""]],""1f3ea"":[""\ud83c\udfea"",[""convenience_store""]],""1f3eb"":[""\ud83c\udfeb"",[""school""]],
""1f3ec"":[""\ud83c\udfec"",[""department_store""]],""1f3ed"":[""\ud83c\udfed"",[""factory""]],""1f3ee"":[""\ud83c\udfee"",[""izakaya_lantern"",""lantern""]],""1f3ef"":[""\ud83c\udfef"",[""japanese_castle""]],""1f3f0"":[""\ud83c\udff0"",[""european_castle""]],""1f400"":[""\ud83d\udc00"",[""rat""]],""1f401"":[""\ud83d\udc01"",[""mouse2""]],""1f402"":[""\ud83d\udc02"",[""ox""]],""1f403"":[""\ud83d\udc03"",[""water_buffalo""]],""1f404"":[""\ud83d\udc04"",[""cow2""]],""1f405"":[""\ud83d\udc05"",[""tiger2""]],""1f406"":[""\ud83d\udc06"",[""leopard""]],""1f407"":[""\ud83d\udc07"",
[""rabbit2""]],""1f408"":[""\ud83d\udc08"",[""cat2""]],""1f409"":[""\ud83d\udc09"",[""dragon""]],""1f40a"":[""\ud83d\udc0a"",[""crocodile""]],""1f40b"":[""\ud83d\udc0b"",[""whale2""]],""1f40c"":[""\ud83d\udc0c"",[""snail""]],""1f40d"":[""\ud83d\udc0d"",[""snake""]],""1f40e"":[""\ud83d\udc0e"",[""racehorse""]],""1f40f"":[""\ud83d\udc0f"",[""ram""]],""1f410"":[""\ud83d\udc10"",[""goat""]],""1f411"":[""\ud83d\udc11"",[""sheep""]],""1f412"":[""\ud83d\udc12"",[""monkey""]],""1f413"":[""\ud83d\udc13"",[""rooster""]],""1f414"":[""\ud83d\udc14"",[""chicken""]],""1f415"":[""\ud83d\udc15"",
[""dog2""]],""1f416"":[""\ud83d\udc16"",[""pig2""]],""1f417"":[""\ud83d\udc17"",[""boar""]],""1f418"":[""\ud83d\udc18"",[""elephant""]],""1f419"":[""\ud83d\udc19"",[""octopus""]],""1f41a"":[""\ud83d\udc1a"",[""shell""]],""1f41b"":[""\ud83d\udc1b"",[""bug""]],""1f41c"":[""\ud83d\udc1c"",[""ant""]],""1f41d"":[""\ud83d\udc1d"",[""bee"",""honeybee""]],""1f41e"":[""\ud83d\udc1e"",[""beetle""]],""1f41f"":[""\ud83d\udc1f"",[""fish""]],""1f420"":[""\ud83d\udc20"",[""tropical_fish""]],""1f421"":[""\ud83d\udc21"",[""blowfish""]],""1f422"":[""\ud83d\udc22"",[""turtle""]],""1f423"":[""\ud83d\udc23"",
[""hatching_chick""]],""1f424"":[""\ud83d\udc24"",[""baby_chick""]],""1f425"":[""\ud83d\udc25"",[""hatched_chick""]],""1f426"":[""\ud83d\udc26"",[""bird""]],""1f427"":[""\ud83d\udc27"",[""penguin""]],""1f428"":[""\ud83d\udc28"",[""koala""]],""1f429"":[""\ud83d\udc29"",[""poodle""]],""1f42a"":[""\ud83d\udc2a"",[""dromedary_camel""]],""1f42b"":[""\ud83d\udc2b"",[""camel""]],""1f42c"":[""\ud83d\udc2c"",[""dolphin"",""flipper""]],""1f42d"":[""\ud83d\udc2d"",[""mouse""]],""1f42e"":[""\ud83d\udc2e"",[""cow""]],""1f42f"":[""\ud83d\udc2f"",[""tiger""]],""1f430"":[""\ud83d\udc30"",[""rabbit""]],
""1f431"":[""\ud83d\udc31"",[""cat""]],""1f432"":[""\ud83d\udc32"",[""dragon_face""]],""1f433"":[""\ud83d\udc33"",[""whale""]],""1f434"":[""\ud83d\udc34"",[""horse""]],""1f435"":[""\ud83d\udc35"",[""monkey_face""]],""1f436"":[""\ud83d\udc36"",[""dog""]],""1f437"":[""\ud83d\udc37"",[""pig""]],""1f438"":[""\ud83d\udc38"",[""frog""]],""1f439"":[""\ud83d\udc39"",[""hamster""]],""1f43a"":[""\ud83d\udc3a"",[""wolf""]],""1f43b"":[""\ud83d\udc3b"",[""bear""]],""1f43c"":[""\ud83d\udc3c"",[""panda_face""]],""1f43d"":[""\ud83d\udc3d"",[""pig_nose""]],""1f43e"":[""\ud83d\udc3e"",[""feet"",""paw_prints""]],
""1f440"":[""\ud83d\udc40"",[""eyes""]],""1f442"":[""\ud83d\udc42"",[""ear""]],""1f443"":[""\ud83d\udc43"",[""nose""]],""1f444"":[""\ud83d\udc44"",[""lips""]],""1f445"":[""\ud83d\udc45"",[""tongue""]],""1f446"":[""\ud83d\udc46"",[""point_up_2""]],""1f447"":[""\ud83d\udc47"",[""point_down""]],""1f448"":[""\ud83d\udc48"",[""point_left""]],""1f449"":[""\ud83d\udc49"",[""point_right""]],""1f44a"":[""\ud83d\udc4a"",[""facepunch"",""punch""]],""1f44b"":[""\ud83d\udc4b"",[""wave""]],""1f44c"":[""\ud83d\udc4c"",[""ok_hand""]],""1f44d"":[""\ud83d\udc4d"",[""thumbsup"",""+1""]],""1f44e"":[""\ud83d\udc4e"",
[""thumbsdown"",""-1""]],""1f44f"":[""\ud83d\udc4f"",[""clap""]],""1f450"":[""\ud83d\udc50"",[""open_hands""]],""1f451"":[""\ud83d\udc51"",[""crown""]],""1f452"":[""\ud83d\udc52"",[""womans_hat""]],""1f453"":[""\ud83d\udc53"",[""eyeglasses""]],""1f454"":[""\ud83d\udc54"",[""necktie""]],""1f455"":[""\ud83d\udc55"",[""shirt"",""tshirt""]],""1f456"":[""\ud83d\udc56"",[""jeans""]],""1f457"":[""\ud83d\udc57"",[""dress""]],""1f458"":[""\ud83d\udc58"",[""kimono""]],""1f459"":[""\ud83d\udc59"",[""bikini""]],""1f45a"":[""\ud83d\udc5a"",[""womans_clothes""]],""1f45b"":[""\ud83d\udc5b"",
[""purse""]],""1f45c"":[""\ud83d\udc5c"",[""handbag""]],""1f45d"":[""\ud83d\udc5d"",[""pouch""]],""1f45e"":[""\ud83d\udc5e"",[""mans_shoe"",""shoe""]],""1f45f"":[""\ud83d\udc5f"",[""athletic_shoe""]],""1f460"":[""\ud83d\udc60"",[""high_heel""]],""1f461"":[""\ud83d\udc61"",[""sandal""]],""1f462"":[""\ud83d\udc62"",[""boot""]],""1f463"":[""\ud83d\udc63"",[""footprints""]],""1f464"":[""\ud83d\udc64"",[""bust_in_silhouette""]],""1f465"":[""\ud83d\udc65"",[""busts_in_silhouette""]],""1f466"":[""\ud83d\udc66"",[""boy""]],""1f467"":[""\ud83d\udc67"",[""girl""]],""1f468"":[""\ud83d\udc68"",
[""man""]],""1f469"":[""\ud83d\udc69"",[""woman""]],""1f46a"":[""\ud83d\udc6a"",[""family""]],""1f46b"":[""\ud83d\udc6b"",[""couple""]],""1f46c"":[""\ud83d\udc6c"",[""two_men_holding_hands""]],""1f46d"":[""\ud83d\udc6d"",[""two_women_holding_hands""]],""1f46e"":[""\ud83d\udc6e"",[""cop""]],""1f46f"":[""\ud83d\udc6f"",[""dancers""]],""1f470"":[""\ud83d\udc70"",[""bride_with_veil""]],""1f471"":[""\ud83d\udc71"",[""person_with_blond_hair""]],""1f472"":[""\ud83d\udc72"",[""man_with_gua_pi_mao""]],""1f473"":[""\ud83d\udc73"",[""man_with_turban""]],""1f474"":[""\ud83d\udc74"",
[""older_man""]],""1f475"":[""\ud83d\udc75"",[""older_woman""]],""1f476"":[""\ud83d\udc76"",[""baby""]],""1f477"":[""\ud83d\udc77"",[""construction_worker""]],""1f478"":[""\ud83d\udc78"",[""princess""]],""1f479"":[""\ud83d\udc79"",[""japanese_ogre""]],""1f47a"":[""\ud83d\udc7a"",[""japanese_goblin""]],""1f47b"":[""\ud83d\udc7b"",[""ghost""]],""1f47c"":[""\ud83d\udc7c"",[""angel""]],""1f47d"":[""\ud83d\udc7d"",[""alien""]],""1f47e"":[""\ud83d\udc7e"",[""space_invader""]],""1f47f"":[""\ud83d\udc7f"",[""imp""]],""1f480"":[""\ud83d\udc80"",[""skull""]],""1f481"":[""\ud83d\udc81"",
[""information_desk_person""]],""1f482"":[""\ud83d\udc82"",[""guardsman""]],""1f483"":[""\ud83d\udc83"",[""dancer""]],""1f484"":[""\ud83d\udc84"",[""lipstick""]],""1f485"":[""\ud83d\udc85"",[""nail_care""]],""1f486"":[""\ud83d\udc86"",[""massage""]],""1f487"":[""\ud83d\udc87"",[""haircut""]],""1f488"":[""\ud83d\udc88"",[""barber""]],""1f489"":[""\ud83d\udc89"",[""syringe""]],""1f48a"":[""\ud83d\udc8a"",[""pill""]],""1f48b"":[""\ud83d\udc8b"",[""kiss""]],""1f48c"":[""\ud83d\udc8c"",[""love_letter""]],""1f48d"":[""\ud83d\udc8d"",[""ring""]],""1f48e"":[""\ud83d\udc8e"",[""gem""]],
""1f48f"":[""\ud83d\udc8f"",[""couplekiss""]],""1f490"":[""\ud83d\udc90"",[""bouquet""]],""1f491"":[""\ud83d\udc91"",[""couple_with_heart""]],""1f492"":[""\ud83d\udc92"",[""wedding""]],""1f493"":[""\ud83d\udc93"",[""heartbeat""]],""1f494"":[""\ud83d\udc94"",[""broken_heart""],""</3""],""1f495"":[""\ud83d\udc95"",[""two_hearts""]],""1f496"":[""\ud83d\udc96"",[""sparkling_heart""]],""1f497"":[""\ud83d\udc97"",[""heartpulse""]],""1f498"":[""\ud83d\udc98"",[""cupid""]],""1f499"":[""\ud83d\udc99"",[""blue_heart""],""<3""],""1f49a"":[""\ud83d\udc9a"",[""green_heart""],""<3""],""1f49b"":[""\ud83d\udc9b"",
[""yellow_heart""],""<3""],""1f49c"":[""\ud83d\udc9c"",[""purple_heart""],""<3""],""1f49d"":[""\ud83d\udc9d"",[""gift_heart""]],""1f49e"":[""\ud83d\udc9e"",[""revolving_hearts""]],""1f49f"":[""\ud83d\udc9f"",[""heart_decoration""]],""1f4a0"":[""\ud83d\udca0"",[""diamond_shape_with_a_dot_inside""]],""1f4a1"":[""\ud83d\udca1"",[""bulb""]],""1f4a2"":[""\ud83d\udca2"",[""anger""]],""1f4a3"":[""\ud83d\udca3"",[""bomb""]],""1f4a4"":[""\ud83d\udca4"",[""zzz""]],""1f4a5"":[""\ud83d\udca5"",[""boom"",""collision""]],""1f4a6"":[""\ud83d\udca6"",[""sweat_drops""]],""1f4a7"":[""\ud83d\udca7"",
[""droplet""]],""1f4a8"":[""\ud83d\udca8"",[""dash""]],""1f4a9"":[""\ud83d\udca9"",[""hankey"",""poop"",""shit""]],""1f4aa"":[""\ud83d\udcaa"",[""muscle""]],""1f4ab"":[""\ud83d\udcab"",[""dizzy""]],""1f4ac"":[""\ud83d\udcac"",[""speech_balloon""]],""1f4ad"":[""\ud83d\udcad"",[""thought_balloon""]],""1f4ae"":[""\ud83d\udcae"",[""white_flower""]],""1f4af"":[""\ud83d\udcaf"",[""100""]],""1f4b0"":[""\ud83d\udcb0"",[""moneybag""]],""1f4b1"":[""\ud83d\udcb1"",[""currency_exchange""]],""1f4b2"":[""\ud83d\udcb2"",[""heavy_dollar_sign""]],""1f4b3"":[""\ud83d\udcb3"",[""credit_card""]],
""1f4b4"":[""\ud83d\udcb4"",[""yen""]],""1f4b5"":[""\ud83d\udcb5"",[""dollar""]],""1f4b6"":[""\ud83d\udcb6"",[""euro""]],""1f4b7"":[""\ud83d\udcb7"",[""pound""]],""1f4b8"":[""\ud83d\udcb8"",[""money_with_wings""]],""1f4b9"":[""\ud83d\udcb9"",[""chart""]],""1f4ba"":[""\ud83d\udcba"",[""seat""]],""1f4bb"":[""\ud83d\udcbb"",[""computer""]],""1f4bc"":[""\ud83d\udcbc"",[""briefcase""]],""1f4bd"":[""\ud83d\udcbd"",[""minidisc""]],""1f4be"":[""\ud83d\udcbe"",[""floppy_disk""]],""1f4bf"":[""\ud83d\udcbf"",[""cd""]],""1f4c0"":[""\ud83d\udcc0"",[""dvd""]],""1f4c1"":[""\ud83d\udcc1"",[""file_folder""]],
""1f4c2"":[""\ud83d\udcc2"",[""open_file_folder""]],""1f4c3"":[""\ud83d\udcc3"",[""page_with_curl""]],""1f4c4"":[""\ud83d\udcc4"",[""page_facing_up""]],""1f4c5"":[""\ud83d\udcc5"",[""date""]],""1f4c6"":[""\ud83d\udcc6"",[""calendar""]],""1f4c7"":[""\ud83d\udcc7"",[""card_index""]],""1f4c8"":[""\ud83d\udcc8"",[""chart_with_upwards_trend""]],""1f4c9"":[""\ud83d\udcc9"",[""chart_with_downwards_trend""]],""1f4ca"":[""\ud83d\udcca"",[""bar_chart""]],""1f4cb"":[""\ud83d\udccb"",[""clipboard""]],""1f4cc"":[""\ud83d\udccc"",[""pushpin""]],""1f4cd"":[""\ud83d\udccd"",[""round_pushpin""]],
""1f4ce"":[""\ud83d\udcce"",[""paperclip""]],""1f4cf"":[""\ud83d\udccf"",[""straight_ruler""]],""1f4d0"":[""\ud83d\udcd0"",[""triangular_ruler""]],""1f4d1"":[""\ud83d\udcd1"",[""bookmark_tabs""]],""1f4d2"":[""\ud83d\udcd2"",[""ledger""]],""1f4d3"":[""\ud83d\udcd3"",[""notebook""]],""1f4d4"":[""\ud83d\udcd4"",[""notebook_with_decorative_cover""]],""1f4d5"":[""\ud83d\udcd5"",[""closed_book""]],""1f4d6"":[""\ud83d\udcd6"",[""book"",""open_book""]],""1f4d7"":[""\ud83d\udcd7"",[""green_book""]],""1f4d8"":[""\ud83d\udcd8"",[""blue_book""]],""1f4d9"":[""\ud83d\udcd9"",[""orange_book""]],
""1f4da"":[""\ud83d\udcda"",[""books""]],""1f4db"":[""\ud83d\udcdb"",[""name_badge""]],""1f4dc"":[""\ud83d\udcdc"",[""scroll""]],""1f4dd"":[""\ud83d\udcdd"",[""memo"",""pencil""]],""1f4de"":[""\ud83d\udcde"",[""telephone_receiver""]],""1f4df"":[""\ud83d\udcdf"",[""pager""]],""1f4e0"":[""\ud83d\udce0"",[""fax""]],""1f4e1"":[""\ud83d\udce1"",[""satellite""]],""1f4e2"":[""\ud83d\udce2"",[""loudspeaker""]],""1f4e3"":[""\ud83d\udce3"",[""mega""]],""1f4e4"":[""\ud83d\udce4"",[""outbox_tray""]],""1f4e5"":[""\ud83d\udce5"",[""inbox_tray""]],""1f4e6"":[""\ud83d\udce6"",[""package""]],
""1f4e7"":[""\ud83d\udce7"",[""e-mail""]],""1f4e8"":[""\ud83d\udce8"",[""incoming_envelope""]],""1f4e9"":[""\ud83d\udce9"",[""envelope_with_arrow""]],""1f4ea"":[""\ud83d\udcea"",[""mailbox_closed""]],""1f4eb"":[""\ud83d\udceb"",[""mailbox""]],""1f4ec"":[""\ud83d\udcec"",[""mailbox_with_mail""]],""1f4ed"":[""\ud83d\udced"",[""mailbox_with_no_mail""]],""1f4ee"":[""\ud83d\udcee"",[""postbox""]],""1f4ef"":[""\ud83d\udcef"",[""postal_horn""]],""1f4f0"":[""\ud83d\udcf0"",[""newspaper""]],""1f4f1"":[""\ud83d\udcf1"",[""iphone""]],""1f4f2"":[""\ud83d\udcf2"",[""calling""]],""1f4f3"":[""\ud83d\udcf3"",
[""vibration_mode""]],""1f4f4"":[""\ud83d\udcf4"",[""mobile_phone_off""]],""1f4f5"":[""\ud83d\udcf5"",[""no_mobile_phones""]],""1f4f6"":[""\ud83d\udcf6"",[""signal_strength""]],""1f4f7"":[""\ud83d\udcf7"",[""camera""]],""1f4f9"":[""\ud83d\udcf9"",[""video_camera""]],""1f4fa"":[""\ud83d\udcfa"",[""tv""]],""1f4fb"":[""\ud83d\udcfb"",[""radio""]],""1f4fc"":[""\ud83d\udcfc"",[""vhs""]],""1f500"":[""\ud83d\udd00"",[""twisted_rightwards_arrows""]],""1f501"":[""\ud83d\udd01"",[""repeat""]],""1f502"":[""\ud83d\udd02"",[""repeat_one""]],""1f503"":[""\ud83d\udd03"",[""arrows_clockwise""]],
""1f504"":[""\ud83d\udd04"",[""arrows_counterclockwise""]],""1f505"":[""\ud83d\udd05"",[""low_brightness""]],""1f506"":[""\ud83d\udd06"",[""high_brightness""]],""1f507"":[""\ud83d\udd07"",[""mute""]],""1f508"":[""\ud83d\udd08"",[""speaker""]],""1f509"":[""\ud83d\udd09"",[""sound""]],""1f50a"":[""\ud83d\udd0a"",[""loud_sound""]],""1f50b"":[""\ud83d\udd0b"",[""battery""]],""1f50c"":[""\ud83d\udd0c"",[""electric_plug""]],""1f50d"":[""\ud83d\udd0d"",[""mag""]],""1f50e"":[""\ud83d\udd0e"",[""mag_right""]],""1f50f"":[""\ud83d\udd0f"",[""lock_with_ink_pen""]],""1f510"":[""\ud83d\udd10"",
[""closed_lock_with_key""]],""1f511"":[""\ud83d\udd11"",[""key""]],""1f512"":[""\ud83d\udd12"",[""lock""]],""1f513"":[""\ud83d\udd13"",[""unlock""]],""1f514"":[""\ud83d\udd14"",[""bell""]],""1f515"":[""\ud83d\udd15"",[""no_bell""]],""1f516"":[""\ud83d\udd16"",[""bookmark""]],""1f517"":[""\ud83d\udd17"",[""link""]],""1f518"":[""\ud83d\udd18"",[""radio_button""]],""1f519"":[""\ud83d\udd19"",[""back""]],""1f51a"":[""\ud83d\udd1a"",[""end""]],""1f51b"":[""\ud83d\udd1b"",[""on""]],""1f51c"":[""\ud83d\udd1c"",[""soon""]],""1f51d"":[""\ud83d\udd1d"",[""top""]],""1f51e"":[""\ud83d\udd1e"",
[""underage""]],""1f51f"":[""\ud83d\udd1f"",[""keycap_ten""]],""1f520"":[""\ud83d\udd20"",[""capital_abcd""]],""1f521"":[""\ud83d\udd21"",[""abcd""]],""1f522"":[""\ud83d\udd22"",[""1234""]],""1f523"":[""\ud83d\udd23"",[""symbols""]],""1f524"":[""\ud83d\udd24"",[""abc""]],""1f525"":[""\ud83d\udd25"",[""fire""]],""1f526"":[""\ud83d\udd26"",[""flashlight""]],""1f527"":[""\ud83d\udd27"",[""wrench""]],""1f528"":[""\ud83d\udd28"",[""hammer""]],""1f529"":[""\ud83d\udd29"",[""nut_and_bolt""]],""1f52a"":[""\ud83d\udd2a"",[""hocho""]],""1f52b"":[""\ud83d\udd2b"",[""gun""]],""1f52c"":[""\ud83d\udd2c"",
[""microscope""]],""1f52d"":[""\ud83d\udd2d"",[""telescope""]],""1f52e"":[""\ud83d\udd2e"",[""crystal_ball""]],""1f52f"":[""\ud83d\udd2f"",[""six_pointed_star""]],""1f530"":[""\ud83d\udd30"",[""beginner""]],""1f531"":[""\ud83d\udd31"",[""trident""]],""1f532"":[""\ud83d\udd32"",[""black_square_button""]],""1f533"":[""\ud83d\udd33"",[""white_square_button""]],""1f534"":[""\ud83d\udd34"",[""red_circle""]],""1f535"":[""\ud83d\udd35"",[""large_blue_circle""]],""1f536"":[""\ud83d\udd36"",[""large_orange_diamond""]],""1f537"":[""\ud83d\udd37"",[""large_blue_diamond""]],
""1f538"":[""\ud83d\udd38"",[""small_orange_diamond""]],""1f539"":[""\ud83d\udd39"",[""small_blue_diamond""]],""1f53a"":[""\ud83d\udd3a"",[""small_red_triangle""]],""1f53b"":[""\ud83d\udd3b"",[""small_red_triangle_down""]],""1f53c"":[""\ud83d\udd3c"",[""arrow_up_small""]],""1f53d"":[""\ud83d\udd3d"",[""arrow_down_small""]],""1f550"":[""\ud83d\udd50"",[""clock1""]],""1f551"":[""\ud83d\udd51"",[""clock2""]],""1f552"":[""\ud83d\udd52"",[""clock3""]],""1f553"":[""\ud83d\udd53"",[""clock4""]],""1f554"":[""\ud83d\udd54"",[""clock5""]],""1f555"":[""\ud83d\udd55"",[""clock6""]],
""1f556"":[""\ud83d\udd56"",[""clock7""]],""1f557"":[""\ud83d\udd57"",[""clock8""]],""1f558"":[""\ud83d\udd58"",[""clock9""]],""1f559"":[""\ud83d\udd59"",[""clock10""]],""1f55a"":[""\ud83d\udd5a"",[""clock11""]],""1f55b"":[""\ud83d\udd5b"",[""clock12""]],""1f55c"":[""\ud83d\udd5c"",[""clock130""]],""1f55d"":[""\ud83d\udd5d"",[""clock230""]],""1f55e"":[""\ud83d\udd5e"",[""clock330""]],""1f55f"":[""\ud83d\udd5f"",[""clock430""]],""1f560"":[""\ud83d\udd60"",[""clock530""]],""1f561"":[""\ud83d\udd61"",[""clock630""]],""1f562"":[""\ud83d\udd62"",[""clock730""]],""1f563"":[""\ud83d\udd63"",
[""clock830""]],""1f564"":[""\ud83d\udd64"",[""clock930""]],""1f565"":[""\ud83d\udd65"",[""clock1030""]],""1f566"":[""\ud83d\udd66"",[""clock1130""]],""1f567"":[""\ud83d\udd67"",[""clock1230""]],""1f5fb"":[""\ud83d\uddfb"",[""mount_fuji""]],""1f5fc"":[""\ud83d\uddfc"",[""tokyo_tower""]],""1f5fd"":[""\ud83d\uddfd"",[""statue_of_liberty""]],""1f5fe"":[""\ud83d\uddfe"",[""japan""]],""1f5ff"":[""\ud83d\uddff"",[""moyai""]],""1f600"":[""\ud83d\ude00"",[""grinning""]],""1f601"":[""\ud83d\ude01"",[""grin""]],""1f602"":[""\ud83d\ude02"",[""joy""]],""1f603"":[""\ud83d\ude03"",[""smiley""],
"":)""],""1f604"":[""\ud83d\ude04"",[""smile""],"":)""],""1f605"":[""\ud83d\ude05"",[""sweat_smile""]],""1f606"":[""\ud83d\ude06"",[""satisfied""]],""1f607"":[""\ud83d\ude07"",[""innocent""]],""1f608"":[""\ud83d\ude08"",[""smiling_imp""]],""1f609"":[""\ud83d\ude09"",[""wink""],"";)""],""1f60a"":[""\ud83d\ude0a"",[""blush""]],""1f60b"":[""\ud83d\ude0b"",[""yum""]],""1f60c"":[""\ud83d\ude0c"",[""relieved""]],""1f60d"":[""\ud83d\ude0d"",[""heart_eyes""]],""1f60e"":[""\ud83d\ude0e"",[""sunglasses""]],""1f60f"":[""\ud83d\ude0f"",[""smirk""]],""1f610"":[""\ud83d\ude10"",[""neutral_face""]],
""1f611"":[""\ud83d\ude11"",[""expressionless""]],""1f612"":[""\ud83d\ude12"",[""unamused""]],""1f613"":[""\ud83d\ude13"",[""sweat""]],""1f614"":[""\ud83d\ude14"",[""pensive""]],""1f615"":[""\ud83d\ude15"",[""confused""]],""1f616"":[""\ud83d\ude16"",[""confounded""]],""1f617"":[""\ud83d\ude17"",[""kissing""]],""1f618"":[""\ud83d\ude18"",[""kissing_heart""]],""1f619"":[""\ud83d\ude19"",[""kissing_smiling_eyes""]],""1f61a"":[""\ud83d\ude1a"",[""kissing_closed_eyes""]],""1f61b"":[""\ud83d\ude1b"",[""stuck_out_tongue""]],""1f61c"":[""\ud83d\ude1c"",[""stuck_out_tongue_winking_eye""],
"";p""],""1f61d"":[""\ud83d\ude1d"",[""stuck_out_tongue_closed_eyes""]],""1f61e"":[""\ud83d\ude1e"",[""disappointed""],"":(""],""1f61f"":[""\ud83d\ude1f"",[""worried""]],""1f620"":[""\ud83d\ude20"",[""angry""]],""1f621"":[""\ud83d\ude21"",[""rage""]],""1f622"":[""\ud83d\ude22"",[""cry""],"":'(""],""1f623"":[""\ud83d\ude23"",[""persevere""]],""1f624"":[""\ud83d\ude24"",[""triumph""]],""1f625"":[""\ud83d\ude25"",[""disappointed_relieved""]],""1f626"":[""\ud83d\ude26"",[""frowning""]],""1f627"":[""\ud83d\ude27"",[""anguished""]],""1f628"":[""\ud83d\ude28"",[""fearful""]],""1f629"":[""\ud83d\ude29"",
[""weary""]],""1f62a"":[""\ud83d\ude2a"",[""sleepy""]],""1f62b"":[""\ud83d\ude2b"",[""tired_face""]],""1f62c"":[""\ud83d\ude2c"",[""grimacing""]],""1f62d"":[""\ud83d\ude2d"",[""sob""],"":'(""],""1f62e"":[""\ud83d\ude2e"",[""open_mouth""]],""1f62f"":[""\ud83d\ude2f"",[""hushed""]],""1f630"":[""\ud83d\ude30"",[""cold_sweat""]],""1f631"":[""\ud83d\ude31"",[""scream""]],""1f632"":[""\ud83d\ude32"",[""astonished""]],""1f633"":[""\ud83d\ude33"",[""flushed""]],""1f634"":[""\ud83d\ude34"",[""sleeping""]],""1f635"":[""\ud83d\ude35"",[""dizzy_face""]],""1f636"":[""\ud83d\ude36"",[""no_mouth""]],
""1f637"":[""\ud83d\ude37"",[""mask""]],""1f638"":[""\ud83d\ude38"",[""smile_cat""]],""1f639"":[""\ud83d\ude39"",[""joy_cat""]],""1f63a"":[""\ud83d\ude3a"",[""smiley_cat""]],""1f63b"":[""\ud83d\ude3b"",[""heart_eyes_cat""]],""1f63c"":[""\ud83d\ude3c"",[""smirk_cat""]],""1f63d"":[""\ud83d\ude3d"",[""kissing_cat""]],""1f63e"":[""\ud83d\ude3e"",[""pouting_cat""]],""1f63f"":[""\ud83d\ude3f"",[""crying_cat_face""]],""1f640"":[""\ud83d\ude40"",[""scream_cat""]],""1f645"":[""\ud83d\ude45"",[""no_good""]],""1f646"":[""\ud83d\ude46"",[""ok_woman""]],""1f647"":[""\ud83d\ude47"",[""bow""]],
""1f648"":[""\ud83d\ude48"",[""see_no_evil""]],""1f649"":[""\ud83d\ude49"",[""hear_no_evil""]],""1f64a"":[""\ud83d\ude4a"",[""speak_no_evil""]],""1f64b"":[""\ud83d\ude4b"",[""raising_hand""]],""1f64c"":[""\ud83d\ude4c"",[""raised_hands""]],""1f64d"":[""\ud83d\ude4d"",[""person_frowning""]],""1f64e"":[""\ud83d\ude4e"",[""person_with_pouting_face""]],""1f64f"":[""\ud83d\ude4f"",[""pray""]],""1f680"":[""\ud83d\ude80"",[""rocket""]],""1f681"":[""\ud83d\ude81"",[""helicopter""]],""1f682"":[""\ud83d\ude82"",[""steam_locomotive""]],""1f683"":[""\ud83d\ude83"",[""railway_car""]],
""1f68b"":[""\ud83d\ude8b"",[""train""]],""1f684"":[""\ud83d\ude84"",[""bullettrain_side""]],""1f685"":[""\ud83d\ude85"",[""bullettrain_front""]],""1f686"":[""\ud83d\ude86"",[""train2""]],""1f687"":[""\ud83d\ude87"",[""metro""]],""1f688"":[""\ud83d\ude88"",[""light_rail""]],""1f689"":[""\ud83d\ude89"",[""station""]],""1f68a"":[""\ud83d\ude8a"",[""tram""]],""1f68c"":[""\ud83d\ude8c"",[""bus""]],""1f68d"":[""\ud83d\ude8d"",[""oncoming_bus""]],""1f68e"":[""\ud83d\ude8e"",[""trolleybus""]],""1f68f"":[""\ud83d\ude8f"",[""busstop""]],""1f690"":[""\ud83d\ude90"",[""minibus""]],""1f691"":[""\ud83d\ude91"",
[""ambulance""]],""1f692"":[""\ud83d\ude92"",[""fire_engine""]],""1f693"":[""\ud83d\ude93"",[""police_car""]],""1f694"":[""\ud83d\ude94"",[""oncoming_police_car""]],""1f695"":[""\ud83d\ude95"",[""taxi""]],""1f696"":[""\ud83d\ude96"",[""oncoming_taxi""]],""1f697"":[""\ud83d\ude97"",[""car"",""red_car""]],""1f698"":[""\ud83d\ude98"",[""oncoming_automobile""]],""1f699"":[""\ud83d\ude99"",[""blue_car""]],""1f69a"":[""\ud83d\ude9a"",[""truck""]],""1f69b"":[""\ud83d\ude9b"",[""articulated_lorry""]],""1f69c"":[""\ud83d\ude9c"",[""tractor""]],""1f69d"":[""\ud83d\ude9d"",[""monorail""]],
""1f69e"":[""\ud83d\ude9e"",[""mountain_railway""]],""1f69f"":[""\ud83d\ude9f"",[""suspension_railway""]],""1f6a0"":[""\ud83d\udea0"",[""mountain_cableway""]],""1f6a1"":[""\ud83d\udea1"",[""aerial_tramway""]],""1f6a2"":[""\ud83d\udea2"",[""ship""]],""1f6a3"":[""\ud83d\udea3"",[""rowboat""]],""1f6a4"":[""\ud83d\udea4"",[""speedboat""]],""1f6a5"":[""\ud83d\udea5"",[""traffic_light""]],""1f6a6"":[""\ud83d\udea6"",[""vertical_traffic_light""]],""1f6a7"":[""\ud83d\udea7"",[""construction""]],""1f6a8"":[""\ud83d\udea8"",[""rotating_light""]],""1f6a9"":[""\ud83d\udea9"",[""triangular_flag_on_post""]],
""1f6aa"":[""\ud83d\udeaa"",[""door""]],""1f6ab"":[""\ud83d\udeab"",[""no_entry_sign""]],""1f6ac"":[""\ud83d\udeac"",[""smoking""]],""1f6ad"":[""\ud83d\udead"",[""no_smoking""]],""1f6ae"":[""\ud83d\udeae"",[""put_litter_in_its_place""]],""1f6af"":[""\ud83d\udeaf"",[""do_not_litter""]],""1f6b0"":[""\ud83d\udeb0"",[""potable_water""]],""1f6b1"":[""\ud83d\udeb1"",[""non-potable_water""]],""1f6b2"":[""\ud83d\udeb2"",[""bike""]],""1f6b3"":[""\ud83d\udeb3"",[""no_bicycles""]],""1f6b4"":[""\ud83d\udeb4"",[""bicyclist""]],""1f6b5"":[""\ud83d\udeb5"",[""mountain_bicyclist""]],
""1f6b6"":[""\ud83d\udeb6"",[""walking""]],""1f6b7"":[""\ud83d\udeb7"",[""no_pedestrians""]],""1f6b8"":[""\ud83d\udeb8"",[""children_crossing""]],""1f6b9"":[""\ud83d\udeb9"",[""mens""]],""1f6ba"":[""\ud83d\udeba"",[""womens""]],""1f6bb"":[""\ud83d\udebb"",[""restroom""]],""1f6bc"":[""\ud83d\udebc"",[""baby_symbol""]],""1f6bd"":[""\ud83d\udebd"",[""toilet""]],""1f6be"":[""\ud83d\udebe"",[""wc""]],""1f6bf"":[""\ud83d\udebf"",[""shower""]],""1f6c0"":[""\ud83d\udec0"",[""bath""]],""1f6c1"":[""\ud83d\udec1"",[""bathtub""]],""1f6c2"":[""\ud83d\udec2"",[""passport_control""]],""1f6c3"":[""\ud83d\udec3"",
[""customs""]],""1f6c4"":[""\ud83d\udec4"",[""baggage_claim""]],""1f6c5"":[""\ud83d\udec5"",[""left_luggage""]],""0023"":[""#\u20e3"",[""hash""]],""0030"":[""0\u20e3"",[""zero""]],""0031"":[""1\u20e3"",[""one""]],""0032"":[""2\u20e3"",[""two""]],""0033"":[""3\u20e3"",[""three""]],""0034"":[""4\u20e3"",[""four""]],""0035"":[""5\u20e3"",[""five""]],""0036"":[""6\u20e3"",[""six""]],""0037"":[""7\u20e3"",[""seven""]],""0038"":[""8\u20e3"",[""eight""]],""0039"":[""9\u20e3"",[""nine""]],""1f1e8-1f1f3"":[""\ud83c\udde8\ud83c\uddf3"",[""cn""]],""1f1e9-1f1ea"":[""\ud83c\udde9\ud83c\uddea"",[""de""]],
""1f1ea-1f1f8"":[""\ud83c\uddea\ud83c\uddf8"",[""es""]],""1f1eb-1f1f7"":[""\ud83c\uddeb\ud83c\uddf7"",[""fr""]],""1f1ec-1f1e7"":[""\ud83c\uddec\ud83c\udde7"",[""gb"",""uk""]],""1f1ee-1f1f9"":[""\ud83c\uddee\ud83c\uddf9"",[""it""]],""1f1ef-1f1f5"":[""\ud83c\uddef\ud83c\uddf5"",[""jp""]],""1f1f0-1f1f7"":[""\ud83c\uddf0\ud83c\uddf7"",[""kr""]],""1f1f7-1f1fa"":[""\ud83c\uddf7\ud83c\uddfa"",[""ru""]],""1f1fa-1f1f8"":[""\ud83c\uddfa\ud83c\uddf8"",[""us""]],""1f910"":[""\ud83e\udd10"",[""dont_tell_anyone""]],""1f912"":[""\ud83e\udd12"",[""sick""]],""1f913"":[""\ud83e\udd13"",
[""nerd""]],""1f914"":[""\ud83e\udd14"",[""thinking""]],""1f37d"":[""\ud83c\udf7d"",[""food""]],""1f940"":[""\ud83e\udd40"",[""wilted_flower""]],""1f91e"":[""\ud83e\udd1e"",[""fingers_crossed""]],100001:["":headache:"",[""headache""]],100002:["":whistle:"",[""whistle""]]};a.EmojiCategories=[""1f604 1f603 1f600 1f60a 263a 1f609 1f60d 1f618 1f61a 1f617 1f619 1f61c 1f61d 1f61b 1f633 1f601 1f614 1f60c 1f612 1f61e 1f910 1f912 1f913 1f914 1f37d 1f389 1f940 1f91e 100001 100002 1f623 1f622 1f602 1f62d 1f62a 1f625 1f630 1f605 1f613 1f629 1f62b 1f628 1f631 1f620 1f621 1f624 1f616 1f606 1f60b 1f637 1f60e 1f634 1f635 1f632 1f61f 1f626 1f627 1f608 1f47f 1f62e 1f62c 1f610 1f615 1f62f 1f636 1f607 1f60f 1f611 1f472 1f473 1f46e 1f477 1f482 1f476 1f466 1f467 1f468 1f469 1f474 1f475 1f471 1f47c 1f478 1f63a 1f638 1f63b 1f63d 1f63c 1f640 1f63f 1f639 1f479 1f47a 1f648 1f649 1f64a 1f480 1f47d 1f525 2728 1f31f 1f4ab 1f4a5 1f4a2 1f4a6 1f4a7 1f4a4 1f4a8 1f442 1f440 1f443 1f445 1f444 1f44d 1f44e 1f44c 1f44a 270a 270c 1f44b 270b 1f450 1f446 1f447 1f449 1f448 1f64c 1f64f 261d 1f44f 1f4aa 1f6b6 1f3c3 1f483 1f46b 1f46a 1f46c 1f46d 1f48f 1f491 1f46f 1f646 1f645 1f481 1f64b 1f486 1f487 1f485 1f470 1f64e 1f64d 1f647 1f3a9 1f451 1f452 1f45f 1f45e 1f461 1f460 1f462 1f455 1f454 1f45a 1f457 1f3bd 1f456 1f458 1f4bc 1f45c 1f45d 1f45b 1f453 1f380 1f302 1f484 1f49b 1f499 1f49c 1f49a 2764 1f494 1f497 1f493 1f495 1f496 1f49e 1f498 1f48c 1f48b 1f48d 1f48e 1f464 1f465 1f4ac 1f463 1f4ad"".split("" ""),
""1f436 1f43a 1f431 1f42d 1f439 1f430 1f438 1f42f 1f428 1f43b 1f437 1f43d 1f42e 1f417 1f435 1f412 1f434 1f411 1f418 1f43c 1f427 1f426 1f424 1f425 1f423 1f414 1f40d 1f422 1f41b 1f41d 1f41c 1f41e 1f40c 1f419 1f41a 1f420 1f41f 1f42c 1f433 1f40b 1f404 1f40f 1f400 1f403 1f405 1f407 1f409 1f40e 1f410 1f413 1f415 1f416 1f401 1f402 1f432 1f421 1f40a 1f42b 1f42a 1f406 1f408 1f429 1f43e 1f490 1f338 1f337 1f340 1f339 1f33b 1f33a 1f341 1f343 1f342 1f33f 1f33e 1f344 1f335 1f334 1f332 1f333 1f330 1f331 1f33c 1f310 1f31e 1f31d 1f31a 1f311 1f312 1f313 1f314 1f315 1f316 1f317 1f318 1f31c 1f31b 1f319 1f30d 1f30e 1f30f 1f30b 1f30c 1f320 2b50 2600 26c5 2601 26a1 2614 2744 26c4 1f300 1f301 1f308 1f30a"".split("" ""),
""1f38d 1f49d 1f38e 1f392 1f393 1f38f 1f386 1f387 1f390 1f391 1f383 1f47b 1f385 1f384 1f381 1f38b 1f389 1f38a 1f388 1f38c 1f52e 1f3a5 1f4f7 1f4f9 1f4fc 1f4bf 1f4c0 1f4bd 1f4be 1f4bb 1f4f1 260e 1f4de 1f4df 1f4e0 1f4e1 1f4fa 1f4fb 1f50a 1f509 1f508 1f507 1f514 1f515 1f4e3 1f4e2 23f3 231b 23f0 231a 1f513 1f512 1f50f 1f510 1f511 1f50e 1f4a1 1f526 1f506 1f505 1f50c 1f50b 1f50d 1f6c0 1f6c1 1f6bf 1f6bd 1f527 1f529 1f528 1f6aa 1f6ac 1f4a3 1f52b 1f52a 1f48a 1f489 1f4b0 1f4b4 1f4b5 1f4b7 1f4b6 1f4b3 1f4b8 1f4f2 1f4e7 1f4e5 1f4e4 2709 1f4e9 1f4e8 1f4ef 1f4eb 1f4ea 1f4ec 1f4ed 1f4ee 1f4e6 1f4dd 1f4c4 1f4c3 1f4d1 1f4ca 1f4c8 1f4c9 1f4dc 1f4cb 1f4c5 1f4c6 1f4c7 1f4c1 1f4c2 2702 1f4cc 1f4ce 2712 270f 1f4cf 1f4d0 1f4d5 1f4d7 1f4d8 1f4d9 1f4d3 1f4d4 1f4d2 1f4da 1f4d6 1f516 1f4db 1f52c 1f52d 1f4f0 1f3a8 1f3ac 1f3a4 1f3a7 1f3bc 1f3b5 1f3b6 1f3b9 1f3bb 1f3ba 1f3b7 1f3b8 1f47e 1f3ae 1f0cf 1f3b4 1f004 1f3b2 1f3af 1f3c8 1f3c0 26bd 26be 1f3be 1f3b1 1f3c9 1f3b3 26f3 1f6b5 1f6b4 1f3c1 1f3c7 1f3c6 1f3bf 1f3c2 1f3ca 1f3c4 1f3a3 2615 1f375 1f376 1f37c 1f37a 1f37b 1f378 1f379 1f377 1f374 1f355 1f354 1f35f 1f357 1f356 1f35d 1f35b 1f364 1f371 1f363 1f365 1f359 1f358 1f35a 1f35c 1f372 1f362 1f361 1f373 1f35e 1f369 1f36e 1f366 1f368 1f367 1f382 1f370 1f36a 1f36b 1f36c 1f36d 1f36f 1f34e 1f34f 1f34a 1f34b 1f352 1f347 1f349 1f353 1f351 1f348 1f34c 1f350 1f34d 1f360 1f346 1f345 1f33d"".split("" ""),
""1f3e0 1f3e1 1f3eb 1f3e2 1f3e3 1f3e5 1f3e6 1f3ea 1f3e9 1f3e8 1f492 26ea 1f3ec 1f3e4 1f307 1f306 1f3ef 1f3f0 26fa 1f3ed 1f5fc 1f5fe 1f5fb 1f304 1f305 1f303 1f5fd 1f309 1f3a0 1f3a1 26f2 1f3a2 1f6a2 26f5 1f6a4 1f6a3 2693 1f680 2708 1f4ba 1f681 1f682 1f68a 1f689 1f69e 1f686 1f684 1f685 1f688 1f687 1f69d 1f683 1f68b 1f68e 1f68c 1f68d 1f699 1f698 1f697 1f695 1f696 1f69b 1f69a 1f6a8 1f693 1f694 1f692 1f691 1f690 1f6b2 1f6a1 1f69f 1f6a0 1f69c 1f488 1f68f 1f3ab 1f6a6 1f6a5 26a0 1f6a7 1f530 26fd 1f3ee 1f3b0 2668 1f5ff 1f3aa 1f3ad 1f4cd 1f6a9 1f1ef-1f1f5 1f1f0-1f1f7 1f1e9-1f1ea 1f1e8-1f1f3 1f1fa-1f1f8 1f1eb-1f1f7 1f1ea-1f1f8 1f1ee-1f1f9 1f1f7-1f1fa 1f1ec-1f1e7"".split("" ""),
""0031 0032 0033 0034 0035 0036 0037 0038 0039 0030 1f51f 1f522 0023 1f523 2b06 2b07 2b05 27a1 1f520 1f521 1f524 2197 2196 2198 2199 2194 2195 1f504 25c0 25b6 1f53c 1f53d 21a9 21aa 2139 23ea 23e9 23eb 23ec 2935 2934 1f197 1f500 1f501 1f502 1f195 1f199 1f192 1f193 1f196 1f4f6 1f3a6 1f201 1f22f 1f233 1f235 1f234 1f232 1f250 1f239 1f23a 1f236 1f21a 1f6bb 1f6b9 1f6ba 1f6bc 1f6be 1f6b0 1f6ae 1f17f 267f 1f6ad 1f237 1f238 1f202 24c2 1f6c2 1f6c4 1f6c5 1f6c3 1f251 3299 3297 1f191 1f198 1f194 1f6ab 1f51e 1f4f5 1f6af 1f6b1 1f6b3 1f6b7 1f6b8 26d4 2733 2747 274e 2705 2734 1f49f 1f19a 1f4f3 1f4f4 1f170 1f171 1f18e 1f17e 1f4a0 27bf 267b 2648 2649 264a 264b 264c 264d 264e 264f 2650 2651 2652 2653 26ce 1f52f 1f3e7 1f4b9 1f4b2 1f4b1 00a9 00ae 2122 274c 203c 2049 2757 2753 2755 2754 2b55 1f51d 1f51a 1f519 1f51b 1f51c 1f503 1f55b 1f567 1f550 1f55c 1f551 1f55d 1f552 1f55e 1f553 1f55f 1f554 1f560 1f555 1f556 1f557 1f558 1f559 1f55a 1f561 1f562 1f563 1f564 1f565 1f566 2716 2795 2796 2797 2660 2665 2663 2666 1f4ae 1f4af 2714 2611 1f518 1f517 27b0 3030 303d 1f531 25fc 25fb 25fe 25fd 25aa 25ab 1f53a 1f532 1f533 26ab 26aa 1f534 1f535 1f53b 2b1c 2b1b 1f536 1f537 1f538 1f539"".split("" "")];
a.escape_rx=function(a){return a.replace(/[-[\]{}()*+?.,\\^$|#\s]/g,""\\$&"")};a.smileys={"":p"":""stuck_out_tongue"",""(SH)"":""flushed"",""-t)"":""scream"",""(VH)"":""smiley"",""(BT)"":""grin"",""(WK)"":""wink"",""(AN)"":""angry"",""(AH)"":""disappointed"","":w)"":""nerd"","":-#"":""dont_tell_anyone"",""*-)"":""thinking"",""+o("":""sick"","";w)"":""whistle"",""-h)"":""headache"",""PL)"":""food"",""(YN)"":""fingers_crossed"",""(W)"":""wilted_flower"",""(P)"":""telephone"","":-s"":""confused"","":')"":""crying"","":("":""worried"",""|-)"":""sleeping"",""(C)"":""cool"",""-c)"":""angel"",""(D)"":""imp"",
"":-*"":""secret"",""(GF)"":""gift"",""(^)"":""birthday"",""(L)"":""heart"",""(U)"":""broken_heart"",""(*)"":""star"",""(O)"":""clock10"",""(CF)"":""coffee"",""($)"":""moneybag"",""(H5)"":""clap"",""(SN)"":""snail"",""(F)"":""rose"",""(SO)"":""soccer"",""-i)"":""bulb"",""(BR)"":""beer"",""(Y)"":""thumbsup"",""(N)"":""thumbsdown"",""<3"":""heart"","":D"":""smile"","":-D"":""smile"","";)"":""wink"","";-)"":""wink"","":-("":""disappointed"","":'("":""cry"","":)"":""smiley"","":-)"":""smiley"","":>"":""laughing"","":->"":""laughing"",""(H)"":""sunglasses"","":-\\\\"":""confused"","":-/"":""confused"","":|"":""neutral_face"","":-|"":""neutral_face"",
"":o"":""open_mouth"","":-o"":""open_mouth"","">:("":""angry"","":-p"":""stuck_out_tongue"","";-p"":""stuck_out_tongue_winking_eye"","":o)"":""monkey_face""};a.smileys_regex=/((^|\s)(<a\b[^>]*>.*?<\/a>)|(:p|\(SH\)|\-t\)|\(VH\)|\(BT\)|\(WK\)|\(AN\)|\(AH\)|:w\)|:\-#|\*\-\)|\+o\(|:o\)|;w\)|\-h\)|PL\)|\(YN\)|\(W\)|\(P\)|:\-s|:'\)|:\(|\|\-\)|\(C\)|\-c\)|\(D\)|:\-\*|\(GF\)|\(\^\)|\(L\)|\(U\)|\(\*\)|\(O\)|\(CF\)|\(\$\)|\(H5\)|\(SN\)|\(F\)|\(SO\)|\-i\)|\(BR\)|\(Y\)|\(N\)|<3|:D|:\-D|;\)|;\-\)|:\-\(|:'\(|:\)|:\-\)|:>|:\->|\(H\)|:\-\\\\|:\-\/|:\||:\-\||:o|:\-o|>:\(|:\-p|;\-p)(?=$|[\s|\?\.,!]))/g})(window.SmxEmojiConfig);
String.prototype.ucfirst=function(){return this.charAt(0).toUpperCase()+this.slice(1)};Array.prototype.quickSort=function(e){e=e||function(b,e){return b>e};if(0===this.length)return[];for(var b=[],k=[],p=this[0],n=1,t=this.length;n<t;n++)e(this[n],p)?k.push(this[n]):b.push(this[n]);return b.quickSort(e).concat(p,k.quickSort(e))};String.prototype.hexEncode=function(){for(var e,b="""",k=0,p=this.length;k<p;k++)e=this.charCodeAt(k).toString(16),b+=""\\u""+(""000""+e).slice(-4).toUpperCase();return b};
String.prototype.hexDecode=function(){for(var e=this.match(/.{1,4}/g)||[],b="""",k=0,p=e.length;k<p;k++)b+=String.fromCharCode(parseInt(e[k],16));return b};
function SMXIcons(e){var b=this;b.bi=""data:image/gif;base64,R0lGODlhAQABAJH/AP///wAAAMDAwAAAACH5BAEAAAIALAAAAAABAAEAAAICVAEAOw=="";var k={},p=[],n="""";e=e||{};if(!e.config)return!1;var t=e.plain_img_path||!1,d=e.config;d.mapping={};var l=function(a,c,b){a=document.createElement(a);if(c&&""object""===typeof c)for(key in c)a.setAttribute(key,c[key]);else c&&a.setAttribute(""id"",c),b&&a.setAttribute(""class"",b);return a};b.newRecentEmoji=function(a){a=l(""span"",{file:a.file,symbol:a.symbol,unicode:a.unicode,
txt:a.txt,""class"":""img emoji-cat-""+a.catid+"" emoji-""+a.txt,title:a.txt.replace(/_/g,"" "").ucfirst(),position:a.position,style:""background-position:""+a.position});b.categories[-1].appendChild(a)};b.Storage=new function(){var a=this;a.Get=function(){var a=""{}"";""undefined""!==typeof localStorage?a=localStorage.smx_emoji||""{}"":""undefined""!==typeof window.external.getStorge&&(a=window.external.getStorge()||""{}"");return JSON.parse(a)};a.Set=function(c){var f=a.Get();f.recent||(f.recent=[]);f.recent_list||
(f.recent_list={});f.recent_list[c.txt]?f.recent_list[c.txt].times+=1:(c.times=1,f.recent_list[c.txt]=c,f.recent.push(c.txt),b.newRecentEmoji(c));f=JSON.stringify(f);""undefined""!==typeof localStorage?localStorage.smx_emoji=f:""undefined""!==typeof window.external.setStorge&&window.external.setStorge(f);return a};a.each=function(c){var b=a.Get();if(b&&b.recent&&b.recent_list){for(var e=b.recent.quickSort(function(a,c){return b.recent_list[a].times<b.recent_list[c].times}),d=0,g=e.length;d<g;d++)c(b.recent_list[e[d]]);
return!0}return!1}};b.menus=[];b.categories=[];b.showCat=function(a){for(var c=-1,d=b.categories.length;c<d;c++)b.categories[c].className=b.categories[c].className.replace("" active"",""""),b.menus[c].className=b.menus[c].className.replace("" active"","""");b.categories[a].className+="" active"";b.menus[a].className+="" active"";b.emojiScroll||(b.emojiScroll=(new scrollbot(document.getElementById(""emoji-cat-list""),e.scrollBarWid)).setStyle({width:""7px""},{width:""7px"",backgroundColor:""lightgray""}));this.emojiScroll.refresh();
""function""===typeof e.onCatChange&&e.onCatChange()};var A=function(a){a||(a=a?a:window.event,""undefined""==typeof a.target&&(a.target=a.srcElement));b.showCat(a.target.getAttribute(""catid""))},B=function(a,c){""SPAN""==a.target.tagName&&(c={txt:a.target.getAttribute(""txt""),unicode:a.target.getAttribute(""unicode""),file:a.target.getAttribute(""file""),position:a.target.getAttribute(""position""),catid:c},b.Storage.Set(c),e.onSelect(c,a))};b.buildTmpl=function(){if(!e.config)return!1;var a=e.emojiBox?!0:!1;
if(a){var c=document.getElementById(e.emojiBox);c&&c.setAttribute(""class"",""emoji-box"");var f=l(""div"",""emoji-cat"");c&&c.appendChild(f);var t=l(""div"",""preload"");c&&c.appendChild(t);c=l(""ul"",null,""emoji-menu-list"");f.appendChild(c);var r=l(""div"",""emoji-cat-list"",""emoji-cat-list"");f.appendChild(r);f=l(""li"",{""class"":""emoji-menu"",catid:-1});f.onclick=A;f.appendChild(l(""a"",{href:""javascript:;"",catid:-1,title:""Recent"",""class"":""menu-recent""}));b.menus[-1]=f;c.appendChild(f);var g=l(""div"");g.setAttribute(""id"",
""emoji-list--1"");g.setAttribute(""class"",""emoji-list"");g.onclick=function(a){a||(a=a?a:window.event,""undefined""==typeof a.target&&(a.target=a.srcElement));B(a,-1)};b.categories[-1]=g;f=b.Storage.each(b.newRecentEmoji);r.appendChild(g)}var u=g=0,y=d.EmojiCategories.length,v=null,h=null,C=[""menu-smile"",""menu-flower"",""menu-bell"",""menu-car"",""menu-grid""];for(g=0;g<y;g++){v=d.EmojiCategories[g];if(a){t.appendChild(l(""span"",""preload""+g));var m=l(""li"",{""class"":""emoji-menu"",catid:g});m.onclick=A;m.appendChild(l(""a"",
{href:""javascript:;"",catid:g,""class"":C[g]}));b.menus[g]=m;c.appendChild(m);m=l(""div"");m.setAttribute(""id"",""emoji-list-""+g);m.setAttribute(""class"",""emoji-list"");m.onclick=function(a){return function(b){b||(b=b?b:window.event,""undefined""==typeof b.target&&(b.target=b.srcElement));B(b,a)}}(g);b.categories[g]=m}var z=0,w=0,q="""";u=0;for(var D=v.length;u<D;u++){9==w&&(z++,w=0);h=d.Emoji[v[u]];q=0==w?24*w+4-2+""px "":""-""+(24*w-4+2)+""px "";q=0==z?q+(24*z+4-2+""px""):q+(""-""+(24*z-4+2)+""px"");if(a){var x=l(""span"",
{file:v[u],symbol:h[2],unicode:h[0],txt:h[1][0],""class"":""img emoji-""+h[1].join("" ""),title:h[1].join("" "").replace(/_/g,"" "").ucfirst(),position:q,style:""background-position:""+q});m.appendChild(x)}p.push(h[0]);if(1<h[1].length)for(x=0;x<h[1].length;x++)k[h[0]]=h[1][x],d.mapping["":""+h[1][x]+"":""]={file:v[u],symbol:h[2],unicode:h[0],txt:h[1][0],position:q,cat:g};else k[h[0]]=h[1][0],d.mapping["":""+h[1][0]+"":""]={file:v[u],symbol:h[2],unicode:h[0],txt:h[1][0],position:q,cat:g};w++}a&&r.appendChild(m)}a&&b.showCat(f?
-1:0);n=new RegExp(""(""+p.join(""|"")+"")"",""g"")};var r=null;r=t?function(a){return d.mapping[a]?'<img class=""icon-emoji emoji-full cat-'+d.mapping[a].cat+'"" src=""'+(t+""cat""+d.mapping[a].cat+""/""+d.mapping[a].file+"".png"")+'"" title=""'+d.mapping[a].txt+'"" />':a}:function(a){return d.mapping[a]?'<img class=""icon-emoji emoji-cat-'+d.mapping[a].cat+'"" code=""'+d.mapping[a].unicode.hexEncode()+'"" txt=""'+d.mapping[a].txt+'"" style=""background-position:'+d.mapping[a].position+';"" src=""'+b.bi+'"" title=""'+d.mapping[a].txt+
'"" />':a};b.toEmoji=function(a){d.mapping||b.buildTmpl();a=b.smilyToCode(a);a=b.unicodeToImage(a);return a=b.codeToImage(a)};var y=/:[^\s:]+:/g;b.codeToImage=function(a){return a.replace(y,function(a){return r(a.trim())})};b.codeToUnicode=function(a){return a.replace(y,function(a){return d.mapping[a.trim()]?d.mapping[a.trim()].unicode:a})};b.codeToUnicodeStr=function(a){return a.replace(y,function(a){return d.mapping[a.trim()]?d.mapping[a.trim()].unicode.hexEncode():a})};b.smilyToCode=function(a){return a.replace(d.smileys_regex,function(a){return a.match(/(<a\b[^>]*>.*?<\/a>)/ig)?
a:"":""+d.smileys[a.trim()]+"":""})};b.smilyToImage=function(a){return a.replace(d.smileys_regex,function(a){return a.match(/(<a\b[^>]*>.*?<\/a>)/ig)?a:r("":""+d.smileys[a.trim()]+"":"")})};b.unicodeToImage=function(a){return a.replace(n,function(a){return r("":""+k[a.trim()]+"":"")})};b.unicodeToCode=function(a){return a.replace(n,function(a){return"":""+k[a]+"":""})};b.unicodeToStr=function(a){return a.replace(n,function(a){return a.hexEncode()})};b.unescapeUnicode=function(a){return a.replace(/\\u([\d\w]{4})/gi,
function(a,b){return String.fromCharCode(parseInt(b,16))})}};


function emojishow(ckey) {
  window.smx_emoji = new SMXIcons({
		config: SmxEmojiConfig,
		emojiBox: ""emoji-box"",
    scrollBarWid: 10,
		onSelect: function(data, e){
       window.external.ConvertEmoji(data.unicode, ckey);
		   //window.external.ConvertEmoji(data.unicode);
		}
	});
	window.smx_emoji.buildTmpl();
}
                            			"))
		' The text is returned unchanged, with no minifying or wrapping.
		Return emcss.Value

	End Function
	''' <summary>
	''' Returns the helper script for converting message text without drawing a picker. It has
	''' to be loaded after the Getemojijs script.
	''' </summary>
	Public Shared Function ShowEmoji() As String
		Dim emcss As New XElement("string")
		' This script uses SMXIcons and SmxEmojiConfig from Getemojijs, so both must be in the
		' same page. emojishow2 must run before any helper, or the helpers return undefined.
		emcss.Add(New XCData(" 
window.onerror = function(message, url, lineNumber) {  
  // code to execute on an error  
  return true; // prevents browser error messages  
};
function emojishow2() {
  window.smx_emoji2 = new SMXIcons({
    config: SmxEmojiConfig
  });
  window.smx_emoji2.buildTmpl();
}
function unescapeUnicode(str){
  try{
    return str.replace(/\\u([\d\w]{4})/gi, function(match, grp){
    if (isNaN(parseInt(grp, 16))) {
      return match;
    }else{
      return String.fromCharCode(parseInt(grp, 16));
    }
    });
  }
  catch(err) {
  }
}
function emoconvertt2(stt){
  try {
    return window.smx_emoji2.toEmoji(stt);
  }
  catch(err) {
  }
}
function emoconverttviewlog(stt){
  try{
    stt=unescapeUnicode(stt);
    return window.smx_emoji2.toEmoji(stt);
  }
    catch(err) {
  }
}
function getemojicode(stt){
  try{
    return window.smx_emoji2.unicodeToCode(stt); 
  }
  catch(err) {
  }
}
function getemojiunicode(stt){
  try{
    return window.smx_emoji2.codeToUnicode(stt);
  }
  catch(err) {
  }
}
function msieversion() {
  try{
    var msie = document.documentMode;
    window.external.GetIEVersion(msie);
  }
  catch(err) {
  }
}
function emounicode(stt){
  try{
    return window.smx_emoji2.unescapeUnicode(stt);
  }
  catch(err) {
  }
}
if (typeof String.prototype.trim !== 'function') {
  String.prototype.trim = function () {
    return this.replace(/^\s+|\s+$/g, '');
  }
}
"))

		' The returned text begins with the space and line break that open the literal, and is
		' otherwise the script exactly as written. Nothing joins it to the JSON script, and none
		' of these helpers needs JSON. Storage is the only code in SMXIcons that calls JSON, and a
		' buildTmpl run without emojiBox never reaches it.
		Return emcss.Value
	End Function
	''' <summary>
	''' Returns only the stylesheet; the scripts come from GetJavascript.
	''' </summary>
	Public Shared Function GetStyles() As String

		' The stylesheet is rebuilt on each call through GetEmojiCSS, so it always reflects the
		' current EMOJIIMGPATH. Its rules only style classes and ids that the picker script sets,
		' so they take effect whenever the stylesheet and the elements are both in the page.
		Return EmojiMenu.GetEmojiCSS
	End Function
	''' <summary>
	''' Loading either script runs only definitions. The JSON object is added when missing, and the
	''' picker script's load-time code only assigns data, prototypes and functions until the host
	''' calls emojishow. The JSON calls sit in Storage.Get and Storage.Set, which first run inside
	''' buildTmpl and on clicks. JSON therefore exists by then, even though its script comes second.
	''' ShowEmoji is not part of this text, and a page that needs its helpers has to load it after
	''' this text.
	''' </summary>
	Public Shared Function GetJavascript() As String
		' The picker script comes first and the JSON script second, joined with no separator.
		' This works because the first text ends with a line break after the closing brace of
		' emojishow.
		Return Getemojijs() & Getjson2()
	End Function
End Class
