' Builds the html for the web UI's controls, each carrying the shared client script hsPB and
' inline handlers that post the control's value back to its page by AJAX. Every Build follows one
' path: it encodes ids and values with Att and JsStr, builds the client post call through PostJs,
' prepends HelperScript, and adds ReadyScript code that turns the markup into a jQuery UI widget
' when that plug-in is loaded. In the browser, hsPB.post merges the control's own pair with the
' fields of its enclosing form, sends the request and hands the text reply to hsPB.process, which
' applies div, prop and cmd entries. All controls on a page share the single window.hsPB object,
' including its timer handlers, its interval and the last data value.
Imports System.Text
Imports System.Web
Imports HomeSeerAPI

''' <summary>
''' The web UI's controls. Each control's Build returns its html with the script that makes it
''' work. A control posts back to "/" &amp; page (the page's postBackProc) when it is used:
''' "id=&lt;id&gt;&amp;&lt;name&gt;=&lt;value&gt;" (a button sends the value "Submit", a check box
''' "checked" or "unchecked"). A control made with submitForm True also sends every field of
''' the form it sits in, in the form's order (the control's own field in its place). The answer
''' (see clsPageBuilder.RenderUpdates) is applied by the script of HelperScript, which each
''' control carries (it defines itself once per page).
''' The client side uses jQuery and, where present, jQuery UI and its plug-ins (dialog, tabs,
''' slider, progressbar, multiselect, blockUI); without them the controls fall back to plain html.
''' </summary>
Public Class clsJQuery

#Region "Shared helpers"

    ''' <summary>A JavaScript string literal (single quoted) holding s.</summary>
    Friend Shared Function JsStr(ByVal s As String) As String
        ' Nothing becomes the empty literal '' so the generated script stays valid.
        ' JavaScriptStringEncode escapes quotes, backslashes and control characters, so the value
        ' cannot end the literal early.
        If s Is Nothing Then s = ""
        Return "'" & HttpUtility.JavaScriptStringEncode(s) & "'"
    End Function

    ''' <summary>
    ''' Encodes s for use inside a quoted html attribute. Nothing gives the empty string, so callers
    ''' can pass unset fields without a check.
    ''' </summary>
    Friend Shared Function Att(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return HttpUtility.HtmlAttributeEncode(s)
    End Function

    ''' <summary>
    ''' Client code that posts id and name=value (valueExpr is a client expression) to the page;
    ''' with submitForm the fields of the enclosing form of "this" are sent too, in the form's order.
    ''' </summary>
    Friend Shared Function PostJs(ByVal page As String, ByVal id As String, ByVal name As String, ByVal valueExpr As String, ByVal submitForm As Boolean,
                                  Optional ByVal fromExpr As String = "this") As String
        ' The data is built as client-side concatenation, so the browser URL-encodes the values,
        ' and the id pair always comes first. Example: id 'b1', name 'b1' and valueExpr "'Submit'"
        ' produce 'id=b1&b1=Submit'.
        Dim d As String = "'id='+encodeURIComponent(" & JsStr(id) & ")"
        ' With no name only the id pair is sent; jqTabs relies on this for a tab click.
        If Not String.IsNullOrEmpty(name) Then
            d &= "+'&'+encodeURIComponent(" & JsStr(name) & ")+'='+encodeURIComponent(" & valueExpr & ")"
        End If
        ' fromExpr is the element whose enclosing form is merged in. It defaults to this, the
        ' element running an inline handler. Ready-script callers pass an element such as e[0] or
        ' f[0], because there this is not the control. Passing "null" skips the form merge.
        Return "hsPB.post(" & JsStr(page) & "," & d & "," & If(submitForm, fromExpr, "null") & ");"
    End Function

    ''' <summary>
    ''' The object is created only when window.hsPB is absent, so every copy after the first does
    ''' nothing, and the handlers, interval and data survive. post prefixes the page with '/' unless
    ''' it already starts with '/' or contains '://'. With a from element it keys the control's
    ''' pairs by decoded name, then ser walks the form and puts a matching pair in that field's
    ''' place; pairs with no matching field go before the form's fields. Example: data
    ''' 'id=x&amp;t=5' in a form with fields a and t gives 'id=x&amp;a=..&amp;t=5'.
    ''' </summary>
    Private Shared ReadOnly HelperJs As String =
        "if(!window.hsPB){window.hsPB={" &
        "handlers:[],timer:null,interval:0,data:''," &
        "el:function(id){return $(document.getElementById(id));}," &
        "ser:function(f,skip){var a=[];skip=skip||{};f.find(':input[name]').each(function(){var e=this,n=e.name,t=(e.type||'').toLowerCase();" &
        "if(!n||e.disabled||t=='button'||t=='submit'||t=='reset'||t=='file'||t=='image'){return;}if(skip[n]){if(skip[n]!==1){a.push(skip[n]);skip[n]=1;}return;}" &
        "if(t=='checkbox'){a.push(encodeURIComponent(n)+'='+(e.checked?'checked':'unchecked'));return;}if(t=='radio'){if(e.checked){a.push(encodeURIComponent(n)+'='+encodeURIComponent(e.value));}return;}" &
        "var v=$(e).val();if($.isArray(v)){for(var i=0;i<v.length;i++){a.push(encodeURIComponent(n)+'='+encodeURIComponent(v[i]));}}else{a.push(encodeURIComponent(n)+'='+encodeURIComponent(v==null?'':v));}});return a.join('&');}," &
        "post:function(page,data,from){var d=data||'';if(from){var f=$(from).closest('form');if(f.length){var k={},o=[],r=[];$.each(String(d).split('&'),function(i,p){if(p){var n=decodeURIComponent(p.split('=')[0]);k[n]=p;o.push(n);}});" &
        "var s=hsPB.ser(f,k);$.each(o,function(i,n){if(k[n]!==1){r.push(k[n]);}});if(s){r.push(s);}d=r.join('&');}}" &
        "var u=String(page||'');if(u.charAt(0)!='/'&&u.indexOf('://')<0){u='/'+u;}" &
        "return $.ajax({type:'POST',url:u,data:d,cache:false,dataType:'text',success:function(r){hsPB.process(r);}});}," &
        "process:function(r){if(!r){return;}var a=null;try{a=JSON.parse(r);}catch(e){return;}if(!$.isArray(a)){return;}" &
        "for(var i=0;i<a.length;i++){var x=a[i];if(!x||x.length<3){continue;}try{" &
        "if(x[0]=='div'){hsPB.el(x[1]).html(x[2]);}else if(x[0]=='prop'){hsPB.prop(x[1],x[2]);}else if(x[0]=='cmd'){hsPB.cmd(x[1],x[2]);}" &
        "}catch(e){}}}," &
        "prop:function(id,v){v=String(v);var p=v.indexOf('=');var op=(p<0?v:v.substring(0,p)).toLowerCase();var rest=p<0?'':v.substring(p+1);" &
        "var q=rest.indexOf('=');var n=q<0?rest:rest.substring(0,q);var val=q<0?'':rest.substring(q+1);var bv=(val=='true')?true:((val=='false')?false:val);var e=hsPB.el(id);" &
        "switch(op){case 'removeattr':e.removeAttr(n);break;case 'addattr':e.attr(n,val);break;case 'prop':e.prop(n,bv);break;" &
        "case 'propclass':$('.'+id).prop(n,bv);break;case 'css':e.css(n,val);break;case 'appenddiv':e.append(rest);break;case 'val':e.val(rest);break;" &
        "case 'progressbar':if($.fn.progressbar&&e.hasClass('ui-progressbar')){e.progressbar('value',parseInt(rest,10));}else{e.find('progress').val(parseInt(rest,10));}break;}}," &
        "cmd:function(c,v){switch(String(c).toLowerCase()){" &
        "case 'refresh':if(String(v).toLowerCase()!='false'){location.reload();}break;" &
        "case 'newpage':location.href=v;break;case 'newpagetab':window.open(v,'_blank');break;" &
        "case 'popmessage':case 'popwarningmessage':case 'popsuccessmessage':alert(v);break;" &
        "case 'opendialog':hsPB.openDialog(v);break;case 'closedialog':hsPB.closeDialog(v);break;" &
        "case 'executefunction':(new Function(v))();break;" &
        "case 'stoptimer':hsPB.stopTimer();break;case 'starttimer':hsPB.startTimer();break;case 'starttimerrunonce':hsPB.tick();break;" &
        "case 'slidingtabopen':hsPB.slide(v,true);break;case 'slidingtabclose':hsPB.slide(v,false);break;" &
        "case 'data':hsPB.data=v;$(document).trigger('hspbdata',[v]);break;}}," &
        "openDialog:function(id){var e=hsPB.el(id);if($.fn.dialog&&e.hasClass('ui-dialog-content')){e.dialog('open');}else{e.show();}}," &
        "closeDialog:function(id){var e=hsPB.el(id);if($.fn.dialog&&e.hasClass('ui-dialog-content')){e.dialog('close');}else{e.hide();}}," &
        "addTimerPost:function(page,fn,ms,off){hsPB.handlers.push({page:page,fn:fn});if(ms>0){hsPB.interval=ms;}if(!off){hsPB.startTimer();}}," &
        "tick:function(){for(var i=0;i<hsPB.handlers.length;i++){var h=hsPB.handlers[i];hsPB.post(h.page,h.fn(),null);}}," &
        "startTimer:function(){hsPB.stopTimer();if(hsPB.interval>0){hsPB.timer=setInterval(hsPB.tick,hsPB.interval);}}," &
        "stopTimer:function(){if(hsPB.timer){clearInterval(hsPB.timer);hsPB.timer=null;}}," &
        "slide:function(id,open){var c=hsPB.el(id+'_content');if(open){c.show();hsPB.el(id+'_sel').show();hsPB.el(id+'_unsel').hide();}else{c.hide();hsPB.el(id+'_sel').hide();hsPB.el(id+'_unsel').show();}}" &
        "};}"

    ''' <summary>
    ''' The client script (hsPB) that posts controls back and applies the answer. It defines
    ''' itself only once per page, so it can be included with every control.
    ''' </summary>
    Public Shared Function HelperScript() As String
        ' process expects a JSON array of three-element arrays. ['div', id, html] replaces an
        ' element's content. ['prop', id, 'op=name=value'] changes an attribute, property, css
        ' value, field value or progress bar; for example 'css=color=red' sets the element's
        ' color, and 'true' and 'false' become booleans for prop. ['cmd', name, value] reloads,
        ' navigates, alerts, opens or closes a dialog, runs code, drives the timer or stores data.
        ' An empty, non-JSON or non-array reply is ignored, and an error in one entry does not
        ' stop the rest.
        Return "<script type='text/javascript'>" & HelperJs & "</script>" & vbCrLf
    End Function

    ''' <summary>Wraps client code to run once the page is ready.</summary>
    Friend Shared Function ReadyScript(ByVal js As String) As String
        ' jQuery runs the function once the DOM is ready, or at once when it already is, so the
        ' code can find elements emitted earlier in the same control's html.
        Return "<script type='text/javascript'>$(function(){" & js & "});</script>" & vbCrLf
    End Function

    ''' <summary>Attribute text for an optional class, style and tool tip.</summary>
    Friend Shared Function CommonAttributes(ByVal className As String, ByVal style As String, ByVal toolTip As String) As String
        ' Each attribute is added only when its value is non-empty, with a leading space so the
        ' result can follow another attribute directly. With all three empty the result is ''.
        Dim s As String = ""
        If Not String.IsNullOrEmpty(className) Then s &= " class='" & Att(className) & "'"
        If Not String.IsNullOrEmpty(style) Then s &= " style='" & Att(style) & "'"
        If Not String.IsNullOrEmpty(toolTip) Then s &= " title='" & Att(toolTip) & "'"
        Return s
    End Function

    ''' <summary>A label text placed before a control (with a line break when it ends with ":").</summary>
    Friend Shared Function LabelHtml(ByVal label As String, ByVal forId As String) As String
        ' The label text is inserted as html without encoding, so it may carry markup; only forId
        ' is encoded.
        If String.IsNullOrEmpty(label) Then Return ""
        Return "<label for='" & Att(forId) & "'>" & label & "</label> "
    End Function

#End Region

#Region "Divs and dialogs"

    ''' <summary>
    ''' A div with the id and attributes. With dialog True it starts hidden and becomes a jQuery UI
    ''' dialog (title, modal) opened by the "opendialog" command.
    ''' </summary>
    Public Shared Function DivStart(ByVal id As String, ByVal attributes As String, ByVal dialog As Boolean, ByVal modal As Boolean,
                                    ByVal title As String, ByVal className As String, ByVal page As String) As String
        ' Returns only the opening tag, and the caller appends the content and then DivEnd.
        ' attributes is inserted as given after a space, so it must already be valid attribute
        ' text.
        Dim s As New StringBuilder
        s.Append("<div id='" & Att(id) & "'")
        If Not String.IsNullOrEmpty(className) Then s.Append(" class='" & Att(className) & "'")
        If Not String.IsNullOrEmpty(attributes) Then s.Append(" " & attributes)
        If dialog Then
            ' A dialog div starts hidden so its content does not show before the ready script
            ' runs. jQuery UI dialog takes the title attribute as its title when no title option
            ' is given.
            s.Append(" style='display:none' title='" & Att(title) & "'>" & vbCrLf)
            ' autoOpen false keeps the dialog closed until the 'opendialog' command calls
            ' hsPB.openDialog. That uses dialog('open') once the div has the ui-dialog-content
            ' class, and plain show() without the plug-in.
            s.Append(ReadyScript("if($.fn.dialog){hsPB.el(" & JsStr(id) & ").dialog({autoOpen:false,modal:" & If(modal, "true", "false") & "});}"))
        Else
            s.Append(">" & vbCrLf)
        End If
        Return s.ToString
    End Function

    Public Shared Function DivEnd() As String
        Return "</div>" & vbCrLf
    End Function

    ''' <summary>
    ''' Makes the div dialogDIV (which holds a form) a dialog titled title with a button
    ''' buttonText that posts the fields of the dialog's form to page and closes it.
    ''' zIndex 0 and width/height -1 leave the defaults. showCancel adds a Cancel button,
    ''' refreshOnSubmit reloads the page after the post, autoOpen opens the dialog at once.
    ''' </summary>
    Public Shared Function AddDialog(ByVal dialogDIV As String, ByVal style As String, ByVal zIndex As Integer, ByVal modal As Boolean,
                                     ByVal page As String, Optional ByVal onOpen As String = "", Optional ByVal title As String = "",
                                     Optional ByVal buttonText As String = "Submit", Optional ByVal width As Integer = -1, Optional ByVal height As Integer = -1,
                                     Optional ByVal showCancel As Boolean = False, Optional ByVal refreshOnSubmit As Boolean = False,
                                     Optional ByVal autoOpen As Boolean = False) As String
        ' An empty caption falls back to 'Submit' because the caption becomes a key of the jQuery
        ' UI buttons object and the text of the fallback button.
        If String.IsNullOrEmpty(buttonText) Then buttonText = "Submit"
        ' The dialog's form is serialized when there is one; otherwise every named input in the
        ' div is used. The post passes null as the from element, so no second form merge happens.
        ' With refreshOnSubmit the page reloads once the request finishes, whether it succeeded or
        ' failed.
        Dim submitJs As String = "var f=d.find('form');var s=hsPB.ser(f.length?f:d,{});" &
            "hsPB.post(" & JsStr(page) & ",s,null)" & If(refreshOnSubmit, ".always(function(){location.reload();})", "") & ";"
        Dim js As New StringBuilder
        ' d is the jQuery element for the div, and every handler built here closes over it, so the
        ' buttons always act on this dialog.
        js.Append("var d=hsPB.el(" & JsStr(dialogDIV) & ");")
        If Not String.IsNullOrEmpty(style) Then js.Append("d.attr('style'," & JsStr(style) & ");")
        ' An existing dialog on the div is destroyed first, so calling AddDialog again for the
        ' same div rebuilds it with the new options and buttons instead of keeping the old ones.
        js.Append("if($.fn.dialog){if(d.hasClass('ui-dialog-content')){d.dialog('destroy');}")
        ' The caption is a computed key because jQuery UI's buttons option maps each caption to
        ' its click handler. The dialog closes as soon as the post is started, not when its answer
        ' arrives.
        js.Append("var b={};b[" & JsStr(buttonText) & "]=function(){" & submitJs & "d.dialog('close');};")
        If showCancel Then js.Append("b['Cancel']=function(){d.dialog('close');};")
        js.Append("var o={autoOpen:" & If(autoOpen, "true", "false") & ",modal:" & If(modal, "true", "false") & ",title:" & JsStr(title) & ",buttons:b};")
        ' Width, height and zIndex are set only when positive, so -1 and 0 keep jQuery UI's
        ' defaults.
        If width > 0 Then js.Append("o.width=" & width.ToString & ";")
        If height > 0 Then js.Append("o.height=" & height.ToString & ";")
        If zIndex > 0 Then js.Append("o.zIndex=" & zIndex.ToString & ";")
        If Not String.IsNullOrEmpty(onOpen) Then js.Append("o.open=function(){" & onOpen & "};")
        js.Append("d.dialog(o);")
        ' Without the dialog plug-in the div works as plain html with one appended button of class
        ' hsdialogbutton. The class test stops repeated calls from adding a second button.
        js.Append("}else{if(!d.find('.hsdialogbutton').length){var x=$('<button type=""button"" class=""hsdialogbutton""></button>').text(" & JsStr(buttonText) & ");")
        js.Append("x.click(function(){" & submitJs & "d.hide();});d.append(x);}" & If(autoOpen, "d.show();", "") & "}")
        ' HelperScript is included because the submit code calls hsPB.ser and hsPB.post.
        Return HelperScript() & "<script type='text/javascript'>$(function(){" & js.ToString & "});</script>" & vbCrLf
    End Function

#End Region

#Region "Buttons and inputs"

    ''' <summary>
    ''' A button (or image button, or link with hyperlink True). Clicking runs
    ''' functionToCallOnClick, then goes to url when one is set, else posts "id=id&amp;name=Submit".
    ''' </summary>
    Public Class jqButton
        Public id As String
        Public name As String
        Public label As String
        Public pageName As String
        Public submitForm As Boolean
        Public imagePathNormal As String = ""
        Public imagePathPressed As String = ""
        Public toolTip As String = ""
        Public functionToCallOnClick As String = ""
        Public visible As Boolean = True
        Public enabled As Boolean = True
        ''' <summary>
        ''' A non-empty url makes a click navigate instead of posting.
        ''' </summary>
        Public url As String = ""
        ''' <summary>
        ''' urlNewWindow opens url in a new tab, through window.open in the handler or through
        ''' target='_blank' on a link.
        ''' </summary>
        Public urlNewWindow As Boolean
        Public hyperlink As Boolean
        Public className As String = ""
        Public style As String = ""
        ''' <summary>
        ''' width and height become pixel styles only when positive.
        ''' </summary>
        Public width As Integer
        Public height As Integer

        ''' <summary>
        ''' id and name both start as name. They can be changed separately before Build: id is used
        ''' for the element and the id pair, name for the posted field.
        ''' </summary>
        Public Sub New(ByVal name As String, Optional ByVal label As String = "", Optional ByVal page As String = "", Optional ByVal submitForm As Boolean = False)
            Me.name = name
            Me.id = name
            Me.label = label
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        ''' <summary>
        ''' functionToCallOnClick runs first, then either the navigation or the post. The trailing
        ''' return false stops the default action, such as following a link's href.
        ''' </summary>
        Private Function ClickJs() As String
            Dim js As String = ""
            If Not String.IsNullOrEmpty(functionToCallOnClick) Then js &= functionToCallOnClick & ";"
            If Not String.IsNullOrEmpty(url) Then
                If urlNewWindow Then
                    js &= "window.open(" & JsStr(url) & ",'_blank');"
                Else
                    js &= "location.href=" & JsStr(url) & ";"
                End If
            Else
                ' The posted value is the constant 'Submit'; for example, a button named 'save'
                ' posts 'id=save&save=Submit'.
                js &= PostJs(pageName, id, name, "'Submit'", submitForm)
            End If
            Return js & "return false;"
        End Function

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            Dim st As String = style
            ' display:none goes in front so the text from style follows it.
            If Not visible Then st = "display:none;" & st
            ' The pieces are joined with ';' so the added width and height come after any earlier
            ' declarations.
            If width > 0 Then st &= ";width:" & width.ToString & "px"
            If height > 0 Then st &= ";height:" & height.ToString & "px"
            Dim common As String = CommonAttributes(className, st, toolTip)
            ' The handler code is attribute-encoded and wrapped in double quotes, and the browser
            ' decodes the entities again before running it.
            Dim onclick As String = " onclick=""" & Att(ClickJs()) & """"
            If hyperlink Then
                ' A link with no url gets href '#', and the handler's return false keeps the page
                ' from jumping to its top.
                Dim href As String = If(String.IsNullOrEmpty(url), "#", url)
                s.Append("<a id='" & Att(id) & "' href='" & Att(href) & "'" & common)
                If urlNewWindow Then s.Append(" target='_blank'")
                ' onclick is added only when the href cannot do the work, that is when there is a
                ' post (no url) or functionToCallOnClick is set. A plain url link relies on href
                ' and target alone.
                If String.IsNullOrEmpty(url) OrElse Not String.IsNullOrEmpty(functionToCallOnClick) Then s.Append(onclick)
                s.Append(">" & If(label, "") & "</a>")
            ElseIf Not String.IsNullOrEmpty(imagePathNormal) Then
                ' Without a separate pressed image the normal one is used, so pressing the mouse
                ' changes nothing visible.
                Dim pressed As String = If(String.IsNullOrEmpty(imagePathPressed), imagePathNormal, imagePathPressed)
                s.Append("<img id='" & Att(id) & "' src='" & Att(imagePathNormal) & "' alt='" & Att(label) & "'" & common)
                If enabled Then
                    ' The image paths are JS-encoded for the quoted literal and then
                    ' attribute-encoded for the double-quoted handler.
                    s.Append(" onmousedown=""this.src='" & Att(HttpUtility.JavaScriptStringEncode(pressed)) & "'""")
                    s.Append(" onmouseup=""this.src='" & Att(HttpUtility.JavaScriptStringEncode(imagePathNormal)) & "'""")
                    s.Append(" onmouseout=""this.src='" & Att(HttpUtility.JavaScriptStringEncode(imagePathNormal)) & "'""")
                    s.Append(" style='cursor:pointer'" & onclick)
                Else
                    ' A disabled image gets no click or mouse handlers and is drawn dimmed.
                    s.Append(" style='opacity:0.4'")
                End If
                s.Append(">")
                ' The label follows the image as separate html text.
                If Not String.IsNullOrEmpty(label) Then s.Append(label)
            Else
                ' type='button' keeps the button from submitting its enclosing form, so its only
                ' action is the onclick. The label text is inserted as html.
                s.Append("<button type='button' id='" & Att(id) & "' name='" & Att(name) & "'" & common)
                If Not enabled Then s.Append(" disabled='disabled'")
                s.Append(onclick & ">" & If(label, "") & "</button>")
            End If
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A text input. A change posts "id=id&amp;name=value" (with submitForm the form too).
    ''' editable True lets a double click open a larger editor titled dialogCaption.
    ''' </summary>
    Public Class jqTextBox
        Public id As String
        Public name As String
        ''' <summary>
        ''' An empty type becomes 'text' in Build.
        ''' </summary>
        Public type As String
        Public defaultText As String
        Public pageName As String
        Public size As Integer
        Public submitForm As Boolean
        Public editable As Boolean
        Public dialogCaption As String = ""
        Public toolTip As String = ""
        Public label As String = ""

        ''' <summary>
        ''' id and name both start as name, the same way as in jqButton.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal type As String, ByVal defaultText As String, ByVal page As String, ByVal size As Integer, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.type = type
            Me.defaultText = defaultText
            Me.pageName = page
            Me.size = size
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            Dim t As String = If(String.IsNullOrEmpty(type), "text", type)
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append(LabelHtml(label, id))
            s.Append("<input type='" & Att(t) & "' id='" & Att(id) & "' name='" & Att(name) & "' value='" & Att(defaultText) & "'")
            ' size is written only when positive, so 0 leaves the browser's default width.
            If size > 0 Then s.Append(" size='" & size.ToString & "'")
            s.Append(CommonAttributes("", "", toolTip))
            ' The change event fires when the field loses focus after an edit, so each edit posts
            ' once rather than on every key.
            s.Append(" onchange=""" & Att(PostJs(pageName, id, name, "this.value", submitForm)) & """")
            ' Password fields get no editor, so their value never appears in a prompt box.
            If editable AndAlso t.ToLower <> "password" Then
                ' The larger editor is the browser's prompt, filled with the current value. A
                ' cancelled prompt (null) or unchanged text does nothing; otherwise the text is
                ' stored and change is triggered so the usual post runs.
                Dim js As String = "var v=prompt(" & JsStr(If(String.IsNullOrEmpty(dialogCaption), name, dialogCaption)) & ",this.value);" &
                    "if(v!==null&&v!=this.value){this.value=v;$(this).change();}"
                s.Append(" ondblclick=""" & Att(js) & """")
            End If
            s.Append(">")
            Return s.ToString
        End Function
    End Class

    ''' <summary>The text box of the bootstrap pages: same posting as jqTextBox, bootstrap markup.</summary>
    Public Class jqTextBoxBootstrap
        Public id As String
        Public name As String
        Public type As String
        Public defaultText As String
        Public pageName As String
        Public size As Integer
        Public submitForm As Boolean
        Public label As String = ""

        Public Sub New(ByVal name As String, ByVal type As String, ByVal defaultText As String, ByVal page As String, ByVal size As Integer, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.type = type
            Me.defaultText = defaultText
            Me.pageName = page
            Me.size = size
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            ' The posting matches jqTextBox, including the fallback to 'text' for an empty type,
            ' but there is no tool tip and no double-click editor.
            Dim t As String = If(String.IsNullOrEmpty(type), "text", type)
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append("<div class='md-form'>")
            s.Append("<input type='" & Att(t) & "' class='form-control' id='" & Att(id) & "' name='" & Att(name) & "' value='" & Att(defaultText) & "'")
            If size > 0 Then s.Append(" size='" & size.ToString & "'")
            s.Append(" onchange=""" & Att(PostJs(pageName, id, name, "this.value", submitForm)) & """>")
            ' The label is placed after the input, inside the same wrapper, with class active; its
            ' text is inserted as html.
            If Not String.IsNullOrEmpty(label) Then s.Append("<label for='" & Att(id) & "' class='active'>" & label & "</label>")
            s.Append("</div>")
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A check box. A click posts "id=id&amp;name=checked" or "=unchecked" (with submitForm the
    ''' form too) after functionToCallOnClick.
    ''' </summary>
    Public Class jqCheckBox
        Public id As String
        Public name As String
        Public label As String
        Public pageName As String
        Public submitForm As Boolean
        Public checked As Boolean
        Public LabelOnLeft As Boolean
        Public toolTip As String = ""
        Public className As String = ""
        Public labelStyle As String = ""
        Public sliderStyle As Boolean
        Public functionToCallOnClick As String = ""
        Public dialogCaption As String = ""
        Public enabled As Boolean = True
        ''' <summary>
        ''' postOnClick is fixed by the constructor. Even with False, a click still posts when
        ''' submitForm is True.
        ''' </summary>
        Private postOnClick As Boolean = True

        Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String)
            ' The short form posts on every click and does not send the form.
            Me.New(name, label, page, True, False)
        End Sub

        Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String, ByVal postOnClick As Boolean, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.label = label
            Me.pageName = page
            Me.postOnClick = postOnClick
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            Dim lbl As String = ""
            If Not String.IsNullOrEmpty(label) Then
                ' labelStyle applies only to the label, and the label text is inserted as html.
                lbl = "<label for='" & Att(id) & "'" & If(String.IsNullOrEmpty(labelStyle), "", " style='" & Att(labelStyle) & "'") & ">" & label & "</label>"
            End If
            If LabelOnLeft Then s.Append(lbl & " ")
            s.Append("<input type='checkbox' id='" & Att(id) & "' name='" & Att(name) & "'")
            ' sliderStyle puts the class 'switch' in front of className. Trim drops the trailing
            ' space when className is empty, and an empty result writes no class attribute.
            Dim cls As String = Trim(If(sliderStyle, "switch ", "") & className)
            If cls <> "" Then s.Append(" class='" & Att(cls) & "'")
            If checked Then s.Append(" checked='checked'")
            If Not enabled Then s.Append(" disabled='disabled'")
            s.Append(CommonAttributes("", "", toolTip))
            Dim js As String = ""
            If Not String.IsNullOrEmpty(functionToCallOnClick) Then js &= functionToCallOnClick & ";"
            ' The state is read when the click runs, after the browser has toggled the box, so it
            ' is the new state; ticking an unticked box named c posts 'id=c&c=checked'.
            If postOnClick Or submitForm Then js &= PostJs(pageName, id, name, "(this.checked?'checked':'unchecked')", submitForm)
            ' When there is nothing to run, no onclick is written at all.
            If js <> "" Then s.Append(" onclick=""" & Att(js) & """")
            s.Append(">")
            If Not LabelOnLeft Then s.Append(" " & lbl)
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A drop list (select). A change posts "id=id&amp;name=value" (with submitForm the form too)
    ''' unless autoPostBack is False.
    ''' </summary>
    Public Class jqDropList
        Public id As String
        Public name As String
        Public pageName As String
        Public submitForm As Boolean
        ''' <summary>
        ''' items keep the order they were added in; Pair.Name is the shown text and Pair.Value the
        ''' posted value.
        ''' </summary>
        Public items As New List(Of Pair)
        ''' <summary>
        ''' -1 marks no option as selected, so the browser shows the first one.
        ''' </summary>
        Public selectedItemIndex As Integer = -1
        Public autoPostBack As Boolean = True
        Public enabled As Boolean = True
        Public style As String = ""
        Public className As String = ""
        Public label As String = ""
        Public toolTip As String = ""
        Public width As Integer

        Public Sub New(ByVal name As String, ByVal page As String, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        Public Sub AddItem(ByVal text As String, ByVal value As String, ByVal selected As Boolean)
            Dim p As New Pair
            p.Name = text
            p.Value = value
            items.Add(p)
            ' Only one index is kept, so a later item added with selected True replaces an earlier
            ' one.
            If selected Then selectedItemIndex = items.Count - 1
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append(LabelHtml(label, id))
            Dim st As String = style
            If width > 0 Then st &= ";width:" & width.ToString & "px"
            s.Append("<select id='" & Att(id) & "' name='" & Att(name) & "'" & CommonAttributes(className, st, toolTip))
            If Not enabled Then s.Append(" disabled='disabled'")
            ' With autoPostBack False no handler is written, and the value is sent only with its
            ' form.
            If autoPostBack Then s.Append(" onchange=""" & Att(PostJs(pageName, id, name, "this.value", submitForm)) & """")
            s.Append(">" & vbCrLf)
            For i As Integer = 0 To items.Count - 1
                s.Append("<option value='" & Att(items(i).Value) & "'")
                If i = selectedItemIndex Then s.Append(" selected='selected'")
                ' The option text is html-encoded and the value attribute-encoded, so both are
                ' shown and posted as given.
                s.Append(">" & HttpUtility.HtmlEncode(If(items(i).Name, "")) & "</option>" & vbCrLf)
            Next
            s.Append("</select>")
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A list with several choices (jQuery multiselect when loaded). Ticking an entry posts
    ''' "id=id&amp;name_value=checked|unchecked"; closing the list posts "name.close" with the
    ''' chosen values joined by "|". In a form the field name carries the chosen values.
    ''' </summary>
    Public Class jqMultiSelect
        Public id As String
        Public name As String
        Public pageName As String
        Public submitForm As Boolean
        Public label As String = ""
        Public width As Integer
        ''' <summary>
        ''' entries and chosen are parallel lists kept in step by AddItem; chosen(i) says whether
        ''' entries(i) starts selected.
        ''' </summary>
        Private ReadOnly entries As New List(Of Pair)
        Private ReadOnly chosen As New List(Of Boolean)

        Public Sub New(ByVal name As String, ByVal page As String, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        Public Sub AddItem(ByVal text As String, ByVal value As String, ByVal selected As Boolean)
            Dim p As New Pair
            p.Name = text
            p.Value = value
            entries.Add(p)
            chosen.Add(selected)
        End Sub

        Public Function Build() As String
            ' The select gets the element id 'ms_' plus id, while the posted id pair keeps the
            ' plain id; the label points at the select.
            Dim elId As String = "ms_" & id
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append(LabelHtml(label, elId))
            s.Append("<select multiple='multiple' id='" & Att(elId) & "' name='" & Att(name) & "'")
            If width > 0 Then s.Append(" style='width:" & width.ToString & "px'")
            s.Append(">" & vbCrLf)
            For i As Integer = 0 To entries.Count - 1
                s.Append("<option value='" & Att(entries(i).Value) & "'" & If(chosen(i), " selected='selected'", "") & ">" &
                         HttpUtility.HtmlEncode(If(entries(i).Name, "")) & "</option>" & vbCrLf)
            Next
            s.Append("</select>")
            ' e.val() is null when nothing is chosen, so '|| []' turns that into an empty value.
            ' e[0] is the from element because this is not the select inside the plug-in's close
            ' callback. Example: with 'a' and 'b' chosen, closing posts 'name.close=a|b'.
            Dim closeJs As String = "var v=e.val()||[];" & PostJs(pageName, id, name & ".close", "v.join('|')", submitForm, "e[0]")
            ' Each tick posts one pair named name_ followed by the entry's value, without the
            ' form; with name 'days', ticking 'mon' posts 'days_mon=checked'.
            Dim clickJs As String = "hsPB.post(" & JsStr(pageName) & ",'id='+encodeURIComponent(" & JsStr(id) & ")+'&'+encodeURIComponent(" &
                JsStr(name & "_") & "+ui.value)+'='+(ui.checked?'checked':'unchecked'),null);"
            ' Without the plug-in, a plain change on the select posts the same close message.
            Dim js As String = "var e=hsPB.el(" & JsStr(elId) & ");if($.fn.multiselect){e.multiselect({" &
                "click:function(event,ui){" & clickJs & "},close:function(){" & closeJs & "}});}" &
                "else{e.change(function(){" & closeJs & "});}"
            s.Append(ReadyScript(js))
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A group of radio buttons; values holds label and posted value of each button. The button
    ''' whose label or value equals checked starts checked. A click posts "id=id&amp;name=value".
    ''' </summary>
    Public Class jqRadioButton
        Public id As String
        Public name As String
        Public pageName As String
        Public submitForm As Boolean
        ''' <summary>
        ''' Keys are the button labels and values the posted values; the buttons appear in the order
        ''' the dictionary enumerates them.
        ''' </summary>
        Public values As New Dictionary(Of String, String)
        Public checked As String = ""
        Public buttonset As Boolean = True
        Public enabled As Boolean = True

        Public Sub New(ByVal name As String, ByVal page As String, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            ' The span carries id so buttonset can turn the group into one widget. Each radio gets
            ' id_0, id_1 and so on, so each label's for attribute can point at its button.
            s.Append("<span id='" & Att(id) & "'>")
            Dim i As Integer = 0
            For Each kv As KeyValuePair(Of String, String) In values
                Dim rid As String = id & "_" & i.ToString
                s.Append("<input type='radio' id='" & Att(rid) & "' name='" & Att(name) & "' value='" & Att(kv.Value) & "'")
                ' checked is compared with both label and value, case-sensitively. If several
                ' buttons match, each is marked checked and the browser keeps the last one in the
                ' group.
                If checked IsNot Nothing AndAlso (checked = kv.Key OrElse checked = kv.Value) Then s.Append(" checked='checked'")
                If Not enabled Then s.Append(" disabled='disabled'")
                ' All buttons share name, so only one can be checked at a time, and a click posts
                ' the clicked button's value.
                s.Append(" onclick=""" & Att(PostJs(pageName, id, name, "this.value", submitForm)) & """>")
                s.Append("<label for='" & Att(rid) & "'>" & HttpUtility.HtmlEncode(kv.Key) & "</label> ")
                i += 1
            Next
            s.Append("</span>")
            If buttonset Then s.Append(ReadyScript("if($.fn.buttonset){hsPB.el(" & JsStr(id) & ").buttonset();}"))
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A color choice (html color input) holding a hex value "RRGGBB". A change posts
    ''' "id=id&amp;name=RRGGBB,decimal" (with submitForm the form too).
    ''' </summary>
    Public Class jqColorPicker
        Public id As String
        Public name As String
        Public pageName As String
        Public size As Integer
        Public color As String
        ''' <summary>
        ''' The constructor does not set submitForm, so it stays False unless it is assigned before
        ''' Build.
        ''' </summary>
        Public submitForm As Boolean

        Public Sub New(ByVal name As String, ByVal page As String, ByVal size As Integer, ByVal color As String)
            Me.name = name
            Me.id = name
            Me.pageName = page
            Me.size = size
            Me.color = color
        End Sub

        Public Function Build() As String
            ' The color is reduced to the six hex digits the color input needs: it is trimmed, '#'
            ' is removed, only the last six digits are kept when longer, and zeros are added on
            ' the left when shorter. Example: '#FF8' gives '000FF8', and Nothing gives '000000'.
            Dim hex As String = If(color, "").Trim.TrimStart("#"c)
            If hex.Length > 6 Then hex = hex.Substring(hex.Length - 6)
            hex = hex.PadLeft(6, "0"c)
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append("<input type='color' id='" & Att(id) & "' value='#" & Att(hex.ToLower) & "'")
            ' The input reports '#rrggbb'. The post drops '#', upper-cases the hex and appends its
            ' decimal value; for example '#ff8000' posts 'FF8000,16744448'.
            s.Append(" onchange=""" & Att(PostJs(pageName, id, name, "this.value.substring(1).toUpperCase()+','+parseInt(this.value.substring(1),16)", submitForm)) & """>")
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A slider from min to max (jQuery UI slider, else a range input). Moving it posts
    ''' "id=id&amp;name=value" (with submitForm the form too).
    ''' </summary>
    Public Class jqSlider
        Public Enum jqSliderOrientation
            horizontal
            vertical
        End Enum

        Public id As String
        Public name As String
        Public min As Integer
        Public max As Integer
        Public value As Integer
        Public orientation As jqSliderOrientation
        Public widthPercent As Integer
        Public pageName As String
        Public submitForm As Boolean

        Public Sub New(ByVal name As String, ByVal min As Integer, ByVal max As Integer, ByVal value As Integer, ByVal orientation As jqSliderOrientation,
                       ByVal widthPercent As Integer, ByVal page As String, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.min = min
            Me.max = max
            Me.value = value
            Me.orientation = orientation
            Me.widthPercent = widthPercent
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            ' A widthPercent of zero or less leaves the width to the browser.
            Dim st As String = If(widthPercent > 0, "width:" & widthPercent.ToString & "%", "")
            ' vertical puts the writing-mode and -webkit-appearance settings in front, which stand
            ' the range input upright in browsers that support them.
            If orientation = jqSliderOrientation.vertical Then st = "writing-mode:bt-lr;-webkit-appearance:slider-vertical;" & st
            s.Append("<input type='range' id='" & Att(id) & "' name='" & Att(name) & "' min='" & min.ToString & "' max='" & max.ToString &
                     "' value='" & value.ToString & "'" & If(st = "", "", " style='" & Att(st) & "'"))
            ' change fires when the thumb is released, so one move gives one post, while the
            ' 'input' handler updates the shown number during the drag without posting.
            s.Append(" onchange=""" & Att(PostJs(pageName, id, name, "this.value", submitForm)) & """>")
            ' The span id_value shows the current value next to the slider.
            s.Append(" <span id='" & Att(id & "_value") & "'>" & value.ToString & "</span>")
            s.Append(ReadyScript("hsPB.el(" & JsStr(id) & ").on('input',function(){hsPB.el(" & JsStr(id & "_value") & ").text(this.value);});"))
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A date field (jQuery UI datepicker when loaded). A change posts "id=id&amp;name=date"
    ''' (with submitForm the form too). With multipleDates several dates are kept, separated by
    ''' separator; allowWildcards lets "*" stand for any part.
    ''' </summary>
    Public Class jqDatePicker
        Public id As String
        Public name As String
        Public label As String
        Public pageName As String
        Public submitForm As Boolean
        Public separator As String
        Public multipleDates As Boolean
        Public allowWildcards As Boolean
        ''' <summary>
        ''' Date.MinValue, the default, means no date and leaves the field empty.
        ''' </summary>
        Public defaultDate As Date
        Public size As Integer = 12

        Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String, ByVal submitForm As Boolean, ByVal separator As String)
            Me.name = name
            Me.id = name
            Me.label = label
            Me.pageName = page
            Me.submitForm = submitForm
            Me.separator = separator
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append(LabelHtml(label, id))
            ' ToShortDateString uses the server's current culture, so that culture sets the shown
            ' date format.
            Dim v As String = If(defaultDate = Date.MinValue, "", defaultDate.ToShortDateString)
            s.Append("<input type='text' id='" & Att(id) & "' name='" & Att(name) & "' value='" & Att(v) & "' size='" & size.ToString & "'")
            s.Append(" onchange=""" & Att(PostJs(pageName, id, name, "this.value", submitForm)) & """>")
            ' The datepicker widget is attached only for a single plain date; with multipleDates
            ' or allowWildcards the field stays plain text.
            If Not multipleDates AndAlso Not allowWildcards Then
                s.Append(ReadyScript("if($.fn.datepicker){hsPB.el(" & JsStr(id) & ").datepicker();}"))
            End If
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A time field showing defaultValue. A change posts "id=id&amp;name=time" when submitForm is
    ''' True (with the form); otherwise the value goes with its form.
    ''' </summary>
    Public Class jqTimePicker
        Public id As String
        Public name As String
        Public label As String
        Public pageName As String
        Public submitForm As Boolean
        Public ampm As Boolean
        Public showSeconds As Boolean
        Public defaultValue As String = ""
        Public editable As Boolean = True
        Public width As Integer

        Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.label = label
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append(LabelHtml(label, id))
            ' The size is width plus three characters each for ampm and for showSeconds, or a
            ' fixed 11 when width is zero or less. Example: width 5 with both flags True gives 11.
            Dim sz As Integer = If(width > 0, width + If(ampm, 3, 0) + If(showSeconds, 3, 0), 11)
            s.Append("<input type='text' id='" & Att(id) & "' name='" & Att(name) & "' value='" & Att(defaultValue) & "' size='" & sz.ToString & "'")
            s.Append(" placeholder='" & If(showSeconds, "hh:mm:ss", "hh:mm") & If(ampm, " AM", "") & "'")
            ' A field that is not editable is read-only and is edited through a prompt on click.
            ' The prompt triggers change afterwards, so the onchange post still runs when there is
            ' one.
            If Not editable Then s.Append(" readonly='readonly' onclick=""" & Att("var v=prompt('Time',this.value);if(v!==null&&v!=this.value){this.value=v;$(this).change();}") & """")
            ' Without submitForm no handler is written, and the value travels only with a form
            ' post.
            If submitForm Then s.Append(" onchange=""" & Att(PostJs(pageName, id, name, "this.value", True)) & """")
            s.Append(">")
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' Fields for days (showDays), hours, minutes and seconds (showSeconds). The field name holds
    ''' the time span as "d.hh:mm:ss" (TimeSpan.Parse). With submitForm True a change posts the
    ''' form; otherwise the value goes with its form.
    ''' </summary>
    Public Class jqTimeSpanPicker
        Public id As String
        Public name As String
        Public label As String
        Public pageName As String
        Public submitForm As Boolean
        Public defaultTimeSpan As TimeSpan
        Public showDays As Boolean = True
        Public showSeconds As Boolean = True
        ''' <summary>
        ''' width is the size of each part field; zero or less falls back to 2 in Part.
        ''' </summary>
        Public width As Integer = 2

        Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.label = label
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        ''' <summary>
        ''' Each part is a text field with id id_suffix and class tsp_part but no name, so a form
        ''' sends only the hidden field. Parts that are not shown still exist so the script can read
        ''' them.
        ''' </summary>
        Private Function Part(ByVal suffix As String, ByVal value As Integer, ByVal caption As String, ByVal visible As Boolean) As String
            Dim sz As Integer = If(width > 0, width, 2)
            Return "<span" & If(visible, "", " style='display:none'") & "><input type='text' class='tsp_part' id='" & Att(id & "_" & suffix) &
                "' value='" & value.ToString & "' size='" & sz.ToString & "'> " & caption & " </span>"
        End Function

        Public Function Build() As String
            Dim ts As TimeSpan = defaultTimeSpan
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append(LabelHtml(label, id & "_h"))
            s.Append("<span id='" & Att(id & "_tsp") & "'>")
            Dim days As Integer = ts.Days
            Dim hours As Integer = ts.Hours
            ' Without the days field the days are folded into the hours so no time is lost; 1 day
            ' and 3 hours become 27 hours with days 0.
            If Not showDays Then
                hours += days * 24
                days = 0
            End If
            s.Append(Part("d", days, "Days", showDays))
            s.Append(Part("h", hours, "Hours", True))
            s.Append(Part("m", ts.Minutes, "Minutes", True))
            s.Append(Part("s", ts.Seconds, "Seconds", showSeconds))
            ' The hidden field holds the span in TimeSpan.ToString form, such as '1.03:00:00', and
            ' it is the only element carrying name.
            s.Append("<input type='hidden' id='" & Att(id) & "' name='" & Att(name) & "' value='" & Att(ts.ToString) & "'>")
            s.Append("</span>")
            ' On any part change the parts are summed to seconds, with non-numbers counting as 0,
            ' and split again into days, hours, minutes and seconds so overflow carries over.
            ' Example: 25 hours and 70 minutes make 94200 seconds, which gives '1.02:10:00'. Days
            ' are always written, even as '0.'.
            Dim js As String = "var w=hsPB.el(" & JsStr(id & "_tsp") & ");w.find('.tsp_part').change(function(){" &
                "function n(x){var v=parseInt(hsPB.el(" & JsStr(id & "_") & "+x).val(),10);return isNaN(v)?0:v;}" &
                "var t=((n('d')*24+n('h'))*60+n('m'))*60+n('s');var d=Math.floor(t/86400);t-=d*86400;" &
                "var h=Math.floor(t/3600);t-=h*3600;var m=Math.floor(t/60);var sec=t-m*60;" &
                "function p(x){return (x<10?'0':'')+x;}" &
                "var v=d+'.'+p(h)+':'+p(m)+':'+p(sec);var f=hsPB.el(" & JsStr(id) & ");f.val(v);"
            ' f[0], the hidden field, is the from element, so its form is merged; inside the
            ' handler this is the part field, which has no name.
            If submitForm Then js &= PostJs(pageName, id, name, "v", True, "f[0]")
            js &= "});"
            s.Append(ReadyScript(js))
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A list of chosen items with a button that opens a dialog to choose from items (and, with
    ''' allowAddingMoreSelections, add own entries). Saving posts "id=id&amp;id=list", the chosen
    ''' values (JustValues) or texts joined by listSeperatorChar.
    ''' </summary>
    Public Class jqSelector
        Public id As String
        Public name As String
        Public pageName As String
        Public submitForm As Boolean
        Public label As String = ""
        Public labelLeft As String = ""
        Public labelRight As String = ""
        Public dialogCaption As String = ""
        Public listSeperatorChar As String = ","
        Public allowAddingMoreSelections As Boolean
        Public defaultDisplayUseButton As Boolean
        Public JustValues As Boolean
        ''' <summary>
        ''' entries and chosen are parallel lists kept in step by AddItem.
        ''' </summary>
        Private ReadOnly entries As New List(Of Pair)
        Private ReadOnly chosen As New List(Of Boolean)

        Public Sub New(ByVal name As String, ByVal page As String, ByVal submitForm As Boolean)
            Me.name = name
            Me.id = name
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        Public Sub AddItem(ByVal text As String, ByVal value As String, ByVal selected As Boolean)
            Dim p As New Pair
            p.Name = text
            p.Value = value
            entries.Add(p)
            chosen.Add(selected)
        End Sub

        Public Function Build() As String
            ' An empty separator falls back to ','.
            Dim sep As String = If(String.IsNullOrEmpty(listSeperatorChar), ",", listSeperatorChar)
            Dim dlg As String = id & "_dialog"
            Dim s As New StringBuilder
            s.Append(HelperScript())
            Dim shown As New List(Of String)
            For i As Integer = 0 To entries.Count - 1
                If chosen(i) Then shown.Add(HttpUtility.HtmlEncode(If(entries(i).Name, "")))
            Next
            ' The span id_list shows the chosen texts joined by ', ' whatever separator is posted,
            ' and save rewrites it. With defaultDisplayUseButton only the button is shown.
            If Not defaultDisplayUseButton Then s.Append("<span id='" & Att(id & "_list") & "'>" & String.Join(", ", shown) & "</span> ")
            s.Append("<button type='button' onclick=""" & Att("hsPB.openDialog(" & JsStr(dlg) & ");return false;") & """>" &
                     HttpUtility.HtmlEncode(If(String.IsNullOrEmpty(label), "Edit", label)) & "</button>")
            ' The dialog holds two multi-select lists, unchosen entries on the left and chosen
            ' ones on the right. The '>>' and '<<' buttons move the selected options between them.
            s.Append("<div id='" & Att(dlg) & "' style='display:none' title='" & Att(dialogCaption) & "'>")
            s.Append("<table><tr><td>" & HttpUtility.HtmlEncode(labelLeft) & "<br><select multiple='multiple' size='8' class='sel_left'>")
            For i As Integer = 0 To entries.Count - 1
                If Not chosen(i) Then s.Append("<option value='" & Att(entries(i).Value) & "'>" & HttpUtility.HtmlEncode(If(entries(i).Name, "")) & "</option>")
            Next
            s.Append("</select></td><td><button type='button' class='sel_add'>&gt;&gt;</button><br><button type='button' class='sel_remove'>&lt;&lt;</button></td>")
            s.Append("<td>" & HttpUtility.HtmlEncode(labelRight) & "<br><select multiple='multiple' size='8' class='sel_right'>")
            For i As Integer = 0 To entries.Count - 1
                If chosen(i) Then s.Append("<option value='" & Att(entries(i).Value) & "'>" & HttpUtility.HtmlEncode(If(entries(i).Name, "")) & "</option>")
            Next
            s.Append("</select></td></tr></table>")
            ' A typed entry is added to the right list with the text as both value and shown text,
            ' and the box is then cleared; empty text is ignored.
            If allowAddingMoreSelections Then s.Append("<input type='text' class='sel_new' size='30'> <button type='button' class='sel_addnew'>Add</button>")
            s.Append("</div>")
            ' The saved list is read from the right list's options in their current order: values
            ' with JustValues, shown texts otherwise. Example: A and B on the right with separator
            ' ';' give 'A;B'.
            Dim listExpr As String = "$.map(d.find('.sel_right option'),function(o){return " & If(JustValues, "o.value", "$(o).text()") & ";}).join(" & JsStr(sep) & ")"
            ' save posts id both as the id pair and as the field name, without the form, such as
            ' 'id=sel&sel=A;B'. Without the dialog plug-in a plain Save button is appended to the
            ' div.
            Dim js As String = "var d=hsPB.el(" & JsStr(dlg) & ");" &
                "d.find('.sel_add').click(function(){d.find('.sel_left option:selected').appendTo(d.find('.sel_right'));});" &
                "d.find('.sel_remove').click(function(){d.find('.sel_right option:selected').appendTo(d.find('.sel_left'));});" &
                "d.find('.sel_addnew').click(function(){var t=d.find('.sel_new').val();if(t){$('<option>').val(t).text(t).appendTo(d.find('.sel_right'));d.find('.sel_new').val('');}});" &
                "var save=function(){var v=" & listExpr & ";hsPB.el(" & JsStr(id & "_list") & ").text(v);" &
                PostJs(pageName, id, id, "v", False) & "};" &
                "if($.fn.dialog){d.dialog({autoOpen:false,modal:true,width:'auto',buttons:{'Save':function(){save();d.dialog('close');},'Cancel':function(){d.dialog('close');}}});}" &
                "else{$('<button type=""button"">Save</button>').click(function(){save();d.hide();}).appendTo(d);}"
            s.Append(ReadyScript(js))
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A file upload field. The chosen file is posted to the page (multipart) together with
    ''' values as hidden fields; the web server stores it in the temp folder and posts
    ''' "id_Temp_File", "id_Original_File" and "id_Status" to postBackProc.
    ''' </summary>
    Public Class jqFileUploader
        Public id As String
        Public pageName As String
        Public label As String = "Upload"
        Public width As Integer
        Public acceptFiles As String = ""
        Public allowMultipleFiles As Boolean
        ''' <summary>
        ''' Each pair is added to the upload url's query string after id, not to the multipart body.
        ''' </summary>
        Public values As New Dictionary(Of String, String)
        Private ReadOnly extensions As New List(Of String)

        Public Sub New(ByVal id As String, ByVal page As String)
            Me.id = id
            Me.pageName = page
        End Sub

        Public Sub AddExtension(ByVal ext As String)
            If Not String.IsNullOrEmpty(ext) Then extensions.Add(ext)
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            Dim accept As String = acceptFiles
            ' Added extensions replace acceptFiles entirely.
            If extensions.Count > 0 Then accept = String.Join(",", extensions)
            Dim q As New List(Of String)
            q.Add("id=" & HttpUtility.UrlEncode(id))
            For Each kv As KeyValuePair(Of String, String) In values
                q.Add(HttpUtility.UrlEncode(kv.Key) & "=" & HttpUtility.UrlEncode(If(kv.Value, "")))
            Next
            ' The query string is URL-encoded on the server, with id always first.
            Dim target As String = "/" & pageName & "?" & String.Join("&", q)
            s.Append("<span id='" & Att(id) & "'>")
            s.Append("<input type='file' id='" & Att(id & "_file") & "'" & If(accept = "", "", " accept='" & Att(accept) & "'") & If(allowMultipleFiles, " multiple='multiple'", ""))
            If width > 0 Then s.Append(" style='width:" & width.ToString & "px'")
            s.Append("> <button type='button' id='" & Att(id & "_button") & "'>" & HttpUtility.HtmlEncode(label) & "</button></span>")
            ' Each chosen file goes in its own request, as field 'qqfile' of a FormData body, with
            ' its name repeated as the qqfile query value. processData and contentType false let
            ' the browser build the multipart body and its boundary, and each answer goes through
            ' hsPB.process. With no file chosen nothing is sent.
            Dim js As String = "hsPB.el(" & JsStr(id & "_button") & ").click(function(){var fl=hsPB.el(" & JsStr(id & "_file") & ")[0].files;" &
                "for(var i=0;i<fl.length;i++){var fd=new FormData();fd.append('qqfile',fl[i],fl[i].name);" &
                "$.ajax({type:'POST',url:" & JsStr(target) & "+'&qqfile='+encodeURIComponent(fl[i].name),data:fd,processData:false,contentType:false,dataType:'text',success:function(r){hsPB.process(r);}});}});"
            s.Append(ReadyScript(js))
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A text field for a file path on the server with a Browse button that lists the server's
    ''' folders (through the "files" page, from path, files matching the added extensions). A
    ''' change posts "id=id&amp;id=path".
    ''' </summary>
    Public Class jqLocalFileSelector
        Public id As String
        Public pageName As String
        Public submitForm As Boolean
        Public path As String = ""
        Public dialogCaption As String = "Browse"
        Private ReadOnly extensions As New List(Of String)

        Public Sub New(ByVal id As String, ByVal page As String, ByVal submitForm As Boolean)
            Me.id = id
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        Public Sub AddExtension(ByVal ext As String)
            If Not String.IsNullOrEmpty(ext) Then extensions.Add(ext)
        End Sub

        Public Function Build() As String
            ' With no extensions the file tree is asked for '*.*'.
            Dim ext As String = If(extensions.Count > 0, String.Join(",", extensions), "*.*")
            Dim tree As String = id & "_tree"
            Dim s As New StringBuilder
            s.Append(HelperScript())
            ' The field uses id as both element id and name, so a change posts 'id=id&id=path'.
            s.Append("<input type='text' id='" & Att(id) & "' name='" & Att(id) & "' value='" & Att(path) & "' size='50'")
            s.Append(" onchange=""" & Att(PostJs(pageName, id, id, "this.value", submitForm)) & """> ")
            s.Append("<button type='button' onclick=""" & Att("hsPB.el(" & JsStr(tree) & ").toggle();return false;") & """>" & HttpUtility.HtmlEncode(dialogCaption) & "</button>")
            s.Append("<div id='" & Att(tree) & "' class='filetreeview' style='display:none'></div>")
            ' When loaded, the fileTree plug-in starts at path, or '/' when path is empty, and
            ' reads listings from the page 'files'. Choosing a file writes it into the field,
            ' triggers change so the usual post runs, and hides the tree. Without the plug-in the
            ' button toggles an empty div.
            Dim js As String = "var t=hsPB.el(" & JsStr(tree) & ");if($.fn.fileTree){t.fileTree({root:" & JsStr(If(String.IsNullOrEmpty(path), "/", path)) &
                ",script:'files',ext:" & JsStr(ext) & "},function(file){hsPB.el(" & JsStr(id) & ").val(file).change();t.hide();});}"
            s.Append(ReadyScript(js))
            Return s.ToString
        End Function
    End Class

#End Region

#Region "Layout"

    ''' <summary>One tab of jqTabs.</summary>
    Public Class Tab
        ''' <summary>
        ''' tabDIVID names the content div and tabContent is inserted as html.
        ''' </summary>
        Public tabTitle As String = ""
        Public tabDIVID As String = ""
        Public tabContent As String = ""
    End Class

    ''' <summary>
    ''' Tabs (jQuery UI tabs when loaded). defaultTab names the tab shown first: its index, its
    ''' tabDIVID or its title (case ignored); the first tab otherwise. With postOnTabClick a click
    ''' posts "id=tabDIVID".
    ''' </summary>
    Public Class jqTabs
        Public id As String
        Public pageName As String
        Public tabs As New List(Of Tab)
        Public defaultTab As String = ""

        ''' <summary>The index of the tab defaultTab names (0 when it names none).</summary>
        Private Function DefaultIndex() As Integer
            ' defaultTab is first tried as a number: an index in range is used, and one out of
            ' range gives 0 without trying names. Otherwise the first tab whose tabDIVID or title
            ' matches, ignoring case, wins. Example: with three tabs, '2' gives 2 and '5' gives 0.
            Dim d As String = If(defaultTab, "").Trim
            Dim n As Integer
            If Integer.TryParse(d, n) Then Return If(n >= 0 AndAlso n < tabs.Count, n, 0)
            For i As Integer = 0 To tabs.Count - 1
                If String.Equals(If(tabs(i).tabDIVID, ""), d, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(If(tabs(i).tabTitle, ""), d, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return 0
        End Function
        Public postOnTabClick As Boolean

        Public Sub New(ByVal id As String, ByVal page As String)
            Me.id = id
            Me.pageName = page
        End Sub

        ''' <summary>The element id of a tab's div (no spaces).</summary>
        Private Shared Function DivId(ByVal t As Tab) As String
            ' Spaces become underscores because the value is both the href fragment and the
            ' element id; both places call DivId, so they match.
            Return If(t.tabDIVID, "").Replace(" ", "_")
        End Function

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append("<div id='" & Att(id) & "'>" & vbCrLf & "<ul>" & vbCrLf)
            For i As Integer = 0 To tabs.Count - 1
                Dim t As Tab = tabs(i)
                ' The link first shows its tab through hsPB.tabShow, which does nothing once
                ' jQuery UI tabs have taken over the container, because the widget handles its own
                ' clicks.
                Dim js As String = "hsPB.tabShow(" & JsStr(id) & "," & i.ToString & ");"
                ' The post sends only the id pair built from the raw tabDIVID, without the
                ' underscores and without the form; 'Main Tab' posts 'id=Main%20Tab'.
                If postOnTabClick Then js &= PostJs(pageName, t.tabDIVID, "", "''", False)
                ' The tab title is inserted as html.
                s.Append("<li><a href='#" & Att(DivId(t)) & "' onclick=""" & Att(js) & """>" & t.tabTitle & "</a></li>" & vbCrLf)
            Next
            s.Append("</ul>" & vbCrLf)
            For i As Integer = 0 To tabs.Count - 1
                Dim t As Tab = tabs(i)
                ' The class hstab marks the content divs that tabShow hides and shows.
                s.Append("<div id='" & Att(DivId(t)) & "' class='hstab'>" & t.tabContent & "</div>" & vbCrLf)
            Next
            s.Append("</div>" & vbCrLf)
            Dim sel As Integer = DefaultIndex()
            ' tabShow is added to hsPB the first time any jqTabs ready script runs. It hides every
            ' hstab child of the container and shows the nth one. With jQuery UI tabs the option
            ' active picks the default tab; otherwise tabShow shows it.
            s.Append(ReadyScript("if(!hsPB.tabShow){hsPB.tabShow=function(id,n){var w=hsPB.el(id);if($.fn.tabs&&w.hasClass('ui-tabs')){return;}" &
                                 "w.children('.hstab').hide().eq(n).show();};}" &
                                 "var w=hsPB.el(" & JsStr(id) & ");if($.fn.tabs){w.tabs({active:" & sel.ToString & "});}else{hsPB.tabShow(" & JsStr(id) & "," & sel.ToString & ");}"))
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' A tab that slides its content open and closed under a title bar (name_sel shown when open,
    ''' name_unsel when closed, content in name_content). Opening/closing posts
    ''' "name=tab_open" or "name=tab_close" unless callGetOnOpenClose is False.
    ''' </summary>
    Public Class jqSlidingTab
        ''' <summary>The tab's titles and content.</summary>
        Public Class clsTab
            Public Class clsTabName
                Public Selected As String = ""
                Public Unselected As String = ""
            End Class

            Public ID As String = ""
            Public name As String = ""
            Public tabName As New clsTabName
            ''' <summary>The content html.</summary>
            Public fa As String = ""

            ''' <summary>
            ''' Content accumulates in call order, and nothing here clears it.
            ''' </summary>
            Public Sub AddContent(ByVal html As String)
                fa &= html
            End Sub
        End Class

        Public id As String
        Public pageName As String
        Public submitForm As Boolean
        Public tab As New clsTab
        Public initiallyOpen As Boolean
        Public callGetOnOpenClose As Boolean = True
        Public toolTip As String = ""

        Public Sub New(ByVal id As String, ByVal page As String, ByVal submitForm As Boolean)
            Me.id = id
            Me.pageName = page
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            ' An empty selected title falls back to the unselected one, so the open state still
            ' shows a title.
            Dim selTitle As String = If(String.IsNullOrEmpty(tab.tabName.Selected), tab.tabName.Unselected, tab.tabName.Selected)
            ' Clicks on a form control, link, image or label inside the title bar pass through
            ' (return true) so it works as usual. Other clicks flip the state by checking whether
            ' the content is visible now.
            Dim toggle As String = "if($(event.target).closest('input,select,textarea,button,a,img,label').length){return true;}" &
                "var c=hsPB.el(" & JsStr(id & "_content") & ");var o=!c.is(':visible');hsPB.slide(" & JsStr(id) & ",o);"
            ' The post is only '<id>=tab_open' or '<id>=tab_close', with no id pair and no form.
            ' It is sent after the slide, so the display changes before any answer.
            If callGetOnOpenClose Then toggle &= "hsPB.post(" & JsStr(pageName) & ",encodeURIComponent(" & JsStr(id) & ")+'='+(o?'tab_open':'tab_close'),null);"
            toggle &= "return false;"
            Dim s As New StringBuilder
            s.Append(HelperScript())
            s.Append("<div id='" & Att(id) & "' class='slidingtab'" & CommonAttributes("", "", toolTip) & ">" & vbCrLf)
            s.Append("<div class='slidingtab_title' style='cursor:pointer' onclick=""" & Att(toggle) & """>")
            ' Only one of the two titles is visible at a time; initiallyOpen picks which, and
            ' hsPB.slide swaps them along with the content.
            s.Append("<span id='" & Att(id & "_unsel") & "'" & If(initiallyOpen, " style='display:none'", "") & ">" & tab.tabName.Unselected & "</span>")
            s.Append("<span id='" & Att(id & "_sel") & "'" & If(initiallyOpen, "", " style='display:none'") & ">" & selTitle & "</span>")
            s.Append("</div>" & vbCrLf)
            ' The content html is inserted as given.
            s.Append("<div id='" & Att(id & "_content") & "' class='slidingtab_content'" & If(initiallyOpen, "", " style='display:none'") & ">" & tab.fa & "</div>" & vbCrLf)
            s.Append("</div>" & vbCrLf)
            Return s.ToString
        End Function
    End Class

#End Region

#Region "Indicators"

    ''' <summary>
    ''' A busy indicator: the graphic (in DivNameGraphic, shown while Message is set) and the
    ''' message (in DivName).
    ''' </summary>
    Public Class jqSpinner
        Public name As String
        Public Message As String
        Public imagePath As String

        Public Sub New(ByVal name As String, ByVal message As String, ByVal imagePath As String)
            Me.name = name
            Me.Message = message
            ' An empty imagePath falls back to the built-in spinner image.
            Me.imagePath = If(String.IsNullOrEmpty(imagePath), "/images/HomeSeer/ui/spinner.gif", imagePath)
        End Sub

        Public ReadOnly Property DivName As String
            Get
                Return name
            End Get
        End Property

        Public ReadOnly Property DivNameGraphic As String
            Get
                Return name & "_graphic"
            End Get
        End Property

        ''' <summary>The spinner graphic, or nothing when there is no message.</summary>
        Public Function BuildImage() As String
            ' With no message the graphic span stays empty, so the spinner shows only while there
            ' is text to show.
            If String.IsNullOrEmpty(Message) Then Return ""
            Return "<img src='" & Att(imagePath) & "' alt=''>"
        End Function

        Public Function Build() As String
            ' The message is inserted as html.
            Return "<span id='" & Att(DivNameGraphic) & "'>" & BuildImage() & "</span> <span id='" & Att(DivName) & "'>" & If(Message, "") & "</span>"
        End Function
    End Class

    ''' <summary>A spinner shown while the page waits for a postback answer.</summary>
    Public Class jqDynSpinner
        Public name As String
        Public left As Integer
        Public top As Integer

        Public Sub New(ByVal name As String)
            Me.name = name
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            ' The div is absolutely placed at left and top, in pixels, above other content, and
            ' starts hidden.
            s.Append("<div id='" & Att(name) & "' style='display:none;position:absolute;left:" & left.ToString & "px;top:" & top.ToString & "px;z-index:1000'>")
            s.Append("<img src='/images/HomeSeer/ui/spinner.gif' alt=''></div>")
            ' jQuery fires ajaxStart when the first request on the page begins and ajaxStop when
            ' none are left, so the spinner covers every postback on the page, not only one
            ' control's.
            s.Append(ReadyScript("var sp=hsPB.el(" & JsStr(name) & ");$(document).ajaxStart(function(){sp.show();}).ajaxStop(function(){sp.hide();});"))
            Return s.ToString
        End Function
    End Class

    ''' <summary>
    ''' Blocks the page with a message while the content of url is loaded into the div named
    ''' page (a two-stage page: a quick shell, then the slow content).
    ''' </summary>
    Public Class jqBlockUI
        Public url As String
        Public pageName As String
        Public message As String

        Public Sub New(ByVal url As String, ByVal page As String, ByVal message As String)
            Me.url = url
            Me.pageName = page
            Me.message = If(String.IsNullOrEmpty(message), "Please Wait...", message)
        End Sub

        ''' <summary>Client code that blocks the page showing msg.</summary>
        Public Shared Function functionDisplayMessage(ByVal msg As String) As String
            ' The message is html-encoded and then put in a JS literal, because blockUI takes it
            ' as html inside the h2. Without the plug-in nothing is shown.
            Return "if($.blockUI){$.blockUI({message:'<h2>'+" & JsStr(HttpUtility.HtmlEncode(msg)) & "+'</h2>'});}"
        End Function

        Public Function Build() As String
            Dim u As String = If(url, "")
            ' A url that neither starts with '/' nor contains '://' gets a leading '/', the same
            ' rule hsPB.post uses.
            If Not u.StartsWith("/") AndAlso Not u.Contains("://") Then u = "/" & u
            ' The page is blocked before the load starts and unblocked in load's complete
            ' callback, which runs whether the load succeeded or failed.
            Dim js As String = functionDisplayMessage(message) &
                "hsPB.el(" & JsStr(pageName) & ").load(" & JsStr(u) & ",function(){if($.unblockUI){$.unblockUI();}});"
            ' Only scripts are returned; the div named by pageName must be present on the page.
            Return HelperScript() & ReadyScript(js)
        End Function
    End Class

    ''' <summary>A progress bar (jQuery UI when loaded), set with the property change "progressbar=value".</summary>
    Public Class jqProgressBar
        Public id As String
        Public value As Integer
        Public className As String = ""

        Public Sub New(ByVal id As String, ByVal value As Integer)
            Me.id = id
            Me.value = value
        End Sub

        Public Function Build() As String
            Dim s As New StringBuilder
            s.Append(HelperScript())
            ' A native progress element on a 0-100 scale works without jQuery UI, and the
            ' 'progressbar' property change sets its value.
            s.Append("<div id='" & Att(id) & "'" & CommonAttributes(className, "", "") & "><progress max='100' value='" & value.ToString & "'></progress></div>")
            ' With the plug-in the native bar is removed and the div becomes the widget, which
            ' hsPB.prop recognizes by its ui-progressbar class.
            s.Append(ReadyScript("var e=hsPB.el(" & JsStr(id) & ");if($.fn.progressbar){e.empty().progressbar({value:" & value.ToString & "});}"))
            Return s.ToString
        End Function
    End Class

    ''' <summary>A hint shown when the pointer rests on image (or on a "?" when there is none).</summary>
    Public Class jqToolTip
        Public text As String
        Public image As String = ""

        Public Sub New(ByVal text As String)
            Me.text = text
        End Sub

        Public Function build() As String
            ' Without an image a '(?)' span carries the hint in its title attribute, which the
            ' browser shows as the tool tip.
            If String.IsNullOrEmpty(image) Then
                Return "<span class='tooltip' title='" & Att(text) & "'>(?)</span>"
            End If
            Return "<img src='" & Att(image) & "' title='" & Att(text) & "' alt=''>"
        End Function
    End Class

    ''' <summary>
    ''' A table of data (not built by the code that imports it).
    ''' </summary>
    Public Class jDataTable
    End Class

#End Region

End Class
