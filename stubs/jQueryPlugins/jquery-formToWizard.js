/* Stand-in for the formToWizard jQuery plugin: shows a form's fieldsets one at a time as wizard steps. */
(function () {
	function define($) {
		function img(s) { return s && s.charAt(0) !== '[' ? s : ''; }
		function button(o, text, src, cls) {
			var b;
			if (o.buttonType === 'LinkButton') b = $('<a href="#"></a>').text(text);
			else if (o.buttonType === 'ImageButton' && img(src)) b = $('<input type="image" />').attr({ src: img(src), alt: text });
			else b = $('<input type="button" />').val(text);
			return b.addClass('C5SLLC_wizardbtn ' + cls);
		}
		function validStep(step, group) {
			var vals = window.Page_Validators || (window.theForm && window.theForm.Page_Validators) || [], ok = true;
			$.each(vals, function (i, v) {
				if (!$.contains(step, v) || v.enabled === false || v._enabled === false) return;
				if ((v.validationGroup || '') !== (group || '')) return;
				if (typeof window.ValidatorValidate === 'function') {
					window.ValidatorValidate(v, group);
					ok = ok && v.isvalid !== false;
				} else if (typeof v.evaluationfunction === 'function') {
					var r = v.evaluationfunction.call(window.theForm, v);
					if (window.theForm.ValidatorUpdateDisplay) window.theForm.ValidatorUpdateDisplay(v, r);
					ok = ok && r;
				}
			});
			return ok;
		}
		$.fn.formToWizard = function (o) {
			$.each(o = $.extend({}, o), function (k, v) { if (v === '') delete o[k]; }); // an empty option keeps its default
			o = $.extend({ submitButton: '', startStep: '', validationGroup: '', stepName: '', stepClass: '', stepsClass: '', width: '', buttonType: 'Button', startText: '', nextText: 'Next', prevText: 'Back', startImg: '', nextImg: '', prevImg: '' }, o);
			return this.each(function () {
				var $f = $(this), $sets = $f.children('fieldset');
				if (!$sets.length) $sets = $f.find('fieldset');
				if ($f.data('c5wizard') || $sets.length < 2) return;
				$f.data('c5wizard', true);
				if (/^\d+$/.test(o.width)) $f.css('width', o.width + 'px');
				else if (/^\d+(px|%)$/.test(o.width)) $f.css('width', o.width);
				var $submit = $(o.submitButton), $start = $(o.startStep), last = $sets.length - 1;
				var $steps = $('<ul class="C5SLLC_steps"></ul>').addClass(o.stepsClass).insertBefore($sets.first());
				function show(i) {
					$sets.hide().eq(i).show();
					$steps.children().removeClass('current').eq(i).addClass('current');
					$start.val(i);
					$submit.toggle(i === last);
				}
				$sets.each(function (i) {
					var step = this, $cmd = $('<p class="C5SLLC_wizardcmds"></p>').appendTo(step);
					$('<li></li>').addClass(o.stepClass).text(o.stepName + ' ' + (i + 1) + ' ')
						.append($('<span></span>').text($(step).children('legend').first().text())).appendTo($steps);
					if (i > 0) $cmd.append(button(o, o.prevText, o.prevImg, 'prev').click(function () { show(i - 1); return false; }));
					if (i < last) $cmd.append(button(o, i === 0 && o.startText ? o.startText : o.nextText, i === 0 && img(o.startImg) ? o.startImg : o.nextImg, 'next')
						.click(function () { if (validStep(step, o.validationGroup)) show(i + 1); return false; }));
				});
				var s = parseInt($start.val(), 10);
				show(s > 0 && s <= last ? s : 0);
			});
		};
	}
	if (window.jQuery) define(window.jQuery);
	else document.addEventListener('DOMContentLoaded', function () { if (window.jQuery) define(window.jQuery); });
})();
