/*
 * Tag helper the precompiled views run on their <script> tags (written from those callers): a
 * script that carries no nonce, or an empty one, gets the request's CSP nonce, which the pipeline
 * keeps in HttpContext.Items["CspNonce"].
 */
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Razor.TagHelpers;

namespace EnlaceComercialPro.TagHelpers;

[HtmlTargetElement("script")]
public class ScriptNonceTagHelper : TagHelper
{
    [ViewContext]
    [HtmlAttributeNotBound]
    public ViewContext ViewContext { get; set; } = default!;

    public override void Process(TagHelperContext context, TagHelperOutput output)
    {
        var actual = output.Attributes["nonce"]?.Value?.ToString();
        if (!string.IsNullOrEmpty(actual)) return;
        if (ViewContext?.HttpContext.Items["CspNonce"] is string nonce && nonce.Length > 0)
            output.Attributes.SetAttribute("nonce", nonce);
    }
}
