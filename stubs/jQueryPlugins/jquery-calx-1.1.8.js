/* Stand-in for jQuery Calx 1.1.8: fills each field that has data-formula (arithmetic over $A11-style references to the data-id of other fields) as values change. */
(function () {
	function define($) {
		function num(v) { var n = parseFloat(String(v == null ? '' : v).replace(/[^0-9.\-]/g, '')); return isNaN(n) ? 0 : n; }
		function value($root, id) {
			var $f = $root.find("[data-id='" + id + "']").first(), sum = 0;
			if ($f.is(':checkbox,:radio')) return $f.prop('checked') ? num($f.val()) : 0;
			if ($f.is('input,select,textarea')) return num($f.val());
			$f.find(':checked').each(function () { sum += num(this.value); });
			return sum;
		}
		$.fn.calx = function () {
			return this.each(function () {
				var $root = $(this);
				function calc() {
					$root.find('[data-formula]').each(function () {
						var expr = $(this).attr('data-formula').replace(/\$([A-Za-z]+\d+)/g, function (m, id) { return '(' + value($root, id.toUpperCase()) + ')'; });
						if (!/^[0-9.+\-*\/()\s]*$/.test(expr)) return;
						try {
							var r = new Function('return (' + ($.trim(expr) || '0') + ');')();
							$(this).val(isFinite(r) ? r : '');
						} catch (e) { }
					});
				}
				$root.off('.calx').on('change.calx keyup.calx', 'input,select,textarea', calc);
				calc();
			});
		};
		$(function () { $('form').has('[data-formula]').calx(); });
	}
	if (window.jQuery) define(window.jQuery);
	else document.addEventListener('DOMContentLoaded', function () { if (window.jQuery) define(window.jQuery); });
})();
